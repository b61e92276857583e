-- The library's own database for SQL Server: tables, views, procedures and seed data.
-- Run as one script; GO separates the batches. Every id is an int identity, flags are bit,
-- dates datetime (UTC) and text nvarchar. View columns X__Y are lookups through the column XID.

CREATE TABLE [AgentType] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [label] nvarchar(255) NULL,
    [EmailSupportEmailServiceAddressID] int NULL
);
CREATE TABLE [Announcement] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [order] int NULL,
    [category] nvarchar(255) NULL,
    [startdate] datetime NULL,
    [enddate] datetime NULL,
    [isPublic] bit NULL
);
CREATE TABLE [AnnouncementAccess] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [announcementID] int NULL,
    [groupID] int NULL
);
CREATE TABLE [APIJob] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [apiJobTypeID] int NULL,
    [status] nvarchar(255) NULL,
    [label] nvarchar(255) NULL,
    [recordID] int NULL
);
CREATE TABLE [APIJobSetup] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [label] nvarchar(255) NULL,
    [apiJobTypeID] int NULL
);
CREATE TABLE [APIJobType] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [label] nvarchar(255) NULL,
    [sourceObjectID] int NULL,
    [destinationObjectName] nvarchar(255) NULL,
    [destinationObjectExternalFieldName] nvarchar(255) NULL
);
CREATE TABLE [App] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [label] nvarchar(255) NULL,
    [target] nvarchar(255) NULL,
    [url] nvarchar(255) NULL
);
CREATE TABLE [AppGrant] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [usertypeID] int NULL,
    [appID] int NULL,
    [order] int NULL,
    [isHidden] bit NULL
);
CREATE TABLE [Area] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [organizationID] int NULL,
    [codeNumber] int NULL,
    [timezoneoffset] float NULL
);
CREATE TABLE [Attachment] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [parentObjectID] int NULL,
    [parentID] int NULL,
    [isPublic] bit NULL,
    [contentType] nvarchar(255) NULL,
    [bodyLength] int NULL,
    [filename] nvarchar(255) NULL,
    [dlinkSalesforceID] nvarchar(255) NULL
);
CREATE TABLE [Button] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [label] nvarchar(255) NULL,
    [objectID] int NULL,
    [type] int NULL,
    [url] nvarchar(255) NULL,
    [javascript] nvarchar(max) NULL
);
CREATE TABLE [CallCenter] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [label] nvarchar(255) NULL,
    [code] nvarchar(255) NULL,
    [currencyIsoCode] nvarchar(255) NULL
);
CREATE TABLE [Component] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [label] nvarchar(255) NULL
);
CREATE TABLE [CallCenterAccess] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [groupID] int NULL,
    [callcenterID] int NULL
);
CREATE TABLE [CallCenterProductAssignment] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [callcenterID] int NULL,
    [productID] int NULL,
    [order] int NULL
);
CREATE TABLE [ChartType] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [order] int NULL,
    [settingName] nvarchar(255) NULL,
    [label] nvarchar(255) NULL
);
CREATE TABLE [Core] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [secureKey] nvarchar(255) NULL,
    [isEmailNotificationEnabled] bit NULL,
    [label] nvarchar(255) NULL,
    [version] nvarchar(255) NULL,
    [coreVersion] nvarchar(255) NULL,
    [currencyIsoCode] nvarchar(255) NULL,
    [guestUserID] int NULL,
    [administratorID] int NULL,
    [sqlTimeOut] int NULL,
    [listviewTimeOut] int NULL,
    [reportviewTimeOut] int NULL,
    [startURL] nvarchar(255) NULL,
    [startPage] nvarchar(255) NULL,
    [productImagePath] nvarchar(255) NULL,
    [smtpServer] nvarchar(255) NULL,
    [smtpServerPort] nvarchar(255) NULL,
    [smtpServerUseSSL] bit NULL,
    [smtpClientUsername] nvarchar(255) NULL,
    [smtpClientPassword] nvarchar(255) NULL,
    [smtpEmailServiceName] nvarchar(255) NULL,
    [smtpEmailServiceRoutingEmailLocal] nvarchar(255) NULL,
    [smtpEmailServiceRoutingEmailDomain] nvarchar(255) NULL,
    [salesforceURL] nvarchar(255) NULL,
    [salesforceAttachmentURL] nvarchar(255) NULL,
    [criteriaFilterMaximumGroup] int NULL,
    [filterMaximumItem] int NULL,
    [reportViewMaximumCell] int NULL,
    [reportViewMaximumExportRecord] int NULL,
    [reportViewInnerChartWidth] int NULL,
    [translationMaximumImportRecord] int NULL,
    [loginMaximumRetry] int NULL,
    [sendEmailMaxIdleTime] int NULL,
    [sendEmailConnectionLimit] int NULL,
    [sendEmailMaximumRetry] int NULL,
    [displayTime] bit NULL,
    [timezoneID] int NULL,
    [languageID] int NULL,
    [localeID] int NULL
);
CREATE TABLE [Criteria] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [objectID] int NULL,
    [condition] nvarchar(255) NULL
);
CREATE TABLE [CriteriaFilterAssignment] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [criteriaID] int NULL,
    [criteriaOperatorID] int NULL,
    [value] nvarchar(4000) NULL,
    [criteriaFilterGroupID] int NULL,
    [fieldID] int NULL
);
CREATE TABLE [CriteriaFilterGroup] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [criteriaID] int NULL,
    [condition] nvarchar(255) NULL
);
CREATE TABLE [CriteriaOperator] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [label] nvarchar(255) NULL,
    [order] int NULL,
    [logic] nvarchar(4000) NULL
);
CREATE TABLE [DaylightSavingTime] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [timezoneID] int NULL,
    [startDate] datetime NULL,
    [endDate] datetime NULL
);
CREATE TABLE [DetailView] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [objectID] int NULL,
    [componentID] int NULL,
    [label] nvarchar(255) NULL,
    [isDefault] bit NULL,
    [isSystem] bit NULL
);
CREATE TABLE [DetailViewButtonAssignment] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [detailViewID] int NULL,
    [buttonID] int NULL,
    [order] int NULL
);
CREATE TABLE [DetailViewFieldAssignment] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [detailViewID] int NULL,
    [detailViewSectionID] int NULL,
    [fieldID] int NULL,
    [order] int NULL,
    [isRequired] bit NULL,
    [isEditable] bit NULL
);
CREATE TABLE [DetailViewListAssignment] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [detailviewID] int NULL,
    [listviewID] int NULL,
    [parentFieldID] int NULL,
    [order] int NULL
);
CREATE TABLE [DetailViewListButtonAssignment] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [detailViewListAssignmentID] int NULL,
    [buttonID] int NULL,
    [order] int NULL
);
CREATE TABLE [DetailViewSection] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [label] nvarchar(255) NULL,
    [detailViewID] int NULL,
    [order] int NULL,
    [orderFlow] nvarchar(255) NULL,
    [numberOfColumns] int NULL,
    [headerVisible] bit NULL
);
CREATE TABLE [EmailMessage] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [parentObjectID] int NULL,
    [parentID] int NULL,
    [subject] nvarchar(4000) NULL,
    [body] nvarchar(max) NULL,
    [headers] nvarchar(max) NULL,
    [fromName] nvarchar(255) NULL,
    [fromAddress] nvarchar(255) NULL,
    [toAddress] nvarchar(max) NULL,
    [ccAddress] nvarchar(max) NULL,
    [bccAddress] nvarchar(max) NULL,
    [isHTMLBody] bit NULL,
    [hasAttachment] bit NULL,
    [isInbound] bit NULL,
    [isViewed] bit NULL,
    [deliveredDate] datetime NULL,
    [receivedDate] datetime NULL,
    [status] nvarchar(255) NULL
);
CREATE TABLE [EmailNotification] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [label] nvarchar(255) NULL,
    [objectID] int NULL,
    [emailTemplateID] int NULL,
    [sendEmailFromAddress] nvarchar(255) NULL,
    [isSystem] bit NULL
);
CREATE TABLE [EmailNotificationRecipientAssignment] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [emailnotificationID] int NULL,
    [fieldID] int NULL,
    [groupID] int NULL,
    [emailserviceaddressID] int NULL,
    [order] int NULL
);
CREATE TABLE [EmailServiceAddress] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [category] nvarchar(255) NULL,
    [routingEmailLocal] nvarchar(255) NULL,
    [routingEmailDomain] nvarchar(255) NULL
);
CREATE TABLE [EmailTemplate] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [subject] nvarchar(4000) NULL,
    [body] nvarchar(max) NULL,
    [isHTMLBody] bit NULL,
    [isSystem] bit NULL
);
CREATE TABLE [Error] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [innerException] nvarchar(max) NULL,
    [url] nvarchar(4000) NULL,
    [hostAddress] nvarchar(255) NULL
);
CREATE TABLE [Field] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [label] nvarchar(255) NULL,
    [order] int NULL,
    [objectID] int NULL,
    [fieldTypeID] int NULL,
    [parentID] int NULL,
    [defaultValue] nvarchar(4000) NULL,
    [helpInfo] nvarchar(max) NULL,
    [isRequired] bit NULL,
    [isEditable] bit NULL,
    [isSelectable] bit NULL,
    [isFilterable] bit NULL,
    [isAggregateable] bit NULL,
    [isExternalID] bit NULL,
    [fieldSize] int NULL,
    [isUniqueEnforced] bit NULL
);
CREATE TABLE [FieldHistory] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [parentID] int NULL,
    [parentObjectID] int NULL,
    [fieldID] int NULL,
    [newValue] nvarchar(max) NULL,
    [oldValue] nvarchar(max) NULL
);
CREATE TABLE [FieldType] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [label] nvarchar(255) NULL
);
CREATE TABLE [FieldUpdate] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [label] nvarchar(255) NULL,
    [objectID] int NULL,
    [fieldID] int NULL,
    [value] nvarchar(4000) NULL,
    [isSystem] bit NULL
);
CREATE TABLE [FieldValue] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [order] int NULL,
    [label] nvarchar(255) NULL,
    [objectID] int NULL,
    [fieldID] int NULL
);
CREATE TABLE [Group] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [type] nvarchar(255) NULL
);
CREATE TABLE [GroupMember] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [groupID] int NULL,
    [memberGroupID] int NULL
);
CREATE TABLE [HelpArticlePublication] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [language] nvarchar(255) NULL,
    [type] nvarchar(255) NULL,
    [status] nvarchar(255) NULL,
    [versionNumber] int NULL,
    [urlName] nvarchar(255) NULL,
    [articleName] nvarchar(255) NULL,
    [title] nvarchar(4000) NULL,
    [body] nvarchar(max) NULL,
    [keywords] nvarchar(4000) NULL,
    [viewCount] int NULL DEFAULT (0),
    [positiveVoteCount] int NULL DEFAULT (0),
    [negativeVoteCount] int NULL DEFAULT (0)
);
CREATE TABLE [HelpArticlePublicationCategory] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [helpArticlePublicationID] int NULL,
    [type] nvarchar(255) NULL,
    [category] nvarchar(255) NULL
);
CREATE TABLE [HelpArticlePublicationView] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [helpArticlePublicationID] int NULL
);
CREATE TABLE [Label] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [label] nvarchar(max) NULL,
    [isSystem] bit NULL
);
CREATE TABLE [Language] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [label] nvarchar(255) NULL,
    [code] nvarchar(255) NULL
);
CREATE TABLE [ListView] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [objectID] int NULL,
    [criteriaID] int NULL,
    [componentID] int NULL,
    [componentCallCenterID] int NULL,
    [label] nvarchar(255) NULL,
    [isDefault] bit NULL,
    [isSystem] bit NULL,
    [isPublic] bit NULL,
    [recordPerPage] int NULL,
    [orderByFieldID] int NULL,
    [orderByArrangement] nvarchar(255) NULL
);
CREATE TABLE [ListViewAccess] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [listviewID] int NULL,
    [groupID] int NULL
);
CREATE TABLE [ListViewFieldAssignment] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [listviewID] int NULL,
    [fieldID] int NULL,
    [order] int NULL
);
CREATE TABLE [ListViewRecordCountUsage] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [userID] int NULL,
    [listviewID] int NULL,
    [recordCount] int NULL
);
CREATE TABLE [Locale] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [label] nvarchar(255) NULL,
    [dateFormat] nvarchar(255) NULL,
    [timeFormat] nvarchar(255) NULL,
    [cultureName] nvarchar(255) NULL
);
CREATE TABLE [LoginHistory] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [loginTime] datetime NULL,
    [userID] int NULL,
    [hostAddress] nvarchar(255) NULL,
    [status] nvarchar(255) NULL,
    [url] nvarchar(4000) NULL,
    [browserName] nvarchar(255) NULL,
    [browserType] nvarchar(255) NULL,
    [browserVersion] nvarchar(255) NULL,
    [browserPlatform] nvarchar(255) NULL
);
CREATE TABLE [Object] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [coreID] int NULL,
    [objectTypeID] int NULL,
    [label] nvarchar(255) NULL,
    [pluralLabel] nvarchar(255) NULL,
    [isSetup] bit NULL,
    [isPublic] bit NULL,
    [isTranslatable] bit NULL,
    [isProcessSetupable] bit NULL,
    [isValidationSetupable] bit NULL,
    [baseObjectID] int NULL
);
CREATE TABLE [ObjectAccessSetup] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [isSystem] bit NULL,
    [label] nvarchar(255) NULL,
    [objectID] int NULL,
    [criteriaID] int NULL,
    [shareToGroupID] int NULL,
    [isWriteAllowed] bit NULL,
    [criteriaSQLString] nvarchar(max) NULL,
    [criteriaSQLParams] nvarchar(max) NULL
);
CREATE TABLE [ObjectGrant] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [objectID] int NULL,
    [usertypeID] int NULL,
    [create] bit NULL,
    [read] bit NULL,
    [update] bit NULL,
    [delete] bit NULL
);
CREATE TABLE [ObjectType] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [label] nvarchar(255) NULL
);
CREATE TABLE [Organization] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [code] nvarchar(255) NULL
);
CREATE TABLE [PageOverride] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [objectID] int NULL,
    [type] nvarchar(255) NULL,
    [url] nvarchar(4000) NULL
);
CREATE TABLE [Permission] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [label] nvarchar(255) NULL
);
CREATE TABLE [PermissionGrant] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [usertypeID] int NULL,
    [permissionID] int NULL
);
CREATE TABLE [Post] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [message] nvarchar(max) NULL,
    [isPublic] bit NULL,
    [imageURL] nvarchar(4000) NULL
);
CREATE TABLE [PostAccess] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [postID] int NULL,
    [groupID] int NULL
);
CREATE TABLE [Process] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [objectID] int NULL,
    [criteriaID] int NULL,
    [label] nvarchar(255) NULL,
    [create] bit NULL,
    [update] bit NULL,
    [updateConditional] bit NULL,
    [isSystem] bit NULL
);
CREATE TABLE [ProcessAPIJobSetupAssignment] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [processID] int NULL,
    [apijobsetupID] int NULL,
    [order] int NULL
);
CREATE TABLE [ProcessEmailNotificationAssignment] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [processID] int NULL,
    [emailnotificationID] int NULL,
    [order] int NULL
);
CREATE TABLE [ProcessFieldUpdateAssignment] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [processID] int NULL,
    [fieldUpdateID] int NULL,
    [order] int NULL
);
CREATE TABLE [RecordAccess] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [objectID] int NULL,
    [recordID] int NULL,
    [groupID] int NULL,
    [isWriteAllowed] bit NULL,
    [objectAccessSetupID] int NULL
);
CREATE TABLE [RecordType] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [label] nvarchar(255) NULL
);
CREATE TABLE [Report] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [label] nvarchar(255) NULL,
    [pluralLabel] nvarchar(255) NULL,
    [url] nvarchar(4000) NULL,
    [category] nvarchar(255) NULL,
    [order] int NULL,
    [reportviewID] int NULL
);
CREATE TABLE [ReportType] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [order] int NULL,
    [label] nvarchar(255) NULL
);
CREATE TABLE [ReportView] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [objectID] int NULL,
    [criteriaID] int NULL,
    [reportTypeID] int NULL,
    [label] nvarchar(255) NULL,
    [category] nvarchar(255) NULL,
    [isPublic] bit NULL,
    [orderByFieldID] int NULL,
    [orderByArrangement] nvarchar(255) NULL,
    [orderByField2ID] int NULL,
    [orderByArrangement2] nvarchar(255) NULL,
    [aggregateNestFieldID] int NULL
);
CREATE TABLE [ReportViewAccess] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [reportviewID] int NULL,
    [groupID] int NULL
);
CREATE TABLE [ReportViewChart] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [order] int NULL,
    [label] nvarchar(255) NULL,
    [reportviewID] int NULL,
    [chartTypeID] int NULL
);
CREATE TABLE [ReportViewChartFieldAssignment] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [reportviewchartID] int NULL,
    [reportviewfieldassignmentID] int NULL,
    [order] int NULL
);
CREATE TABLE [ReportViewFieldAssignment] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [reportviewID] int NULL,
    [fieldID] int NULL,
    [order] int NULL,
    [aggregateFunctionID] int NULL,
    [aggregateFunction] nvarchar(255) NULL,
    [alias] nvarchar(255) NULL,
    [showInnerChart] bit NULL
);
CREATE TABLE [SystemJobRecordAccess] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [objectID] int NULL,
    [recordID] int NULL,
    [objectAccessSetupID] int NULL,
    [processImmediately] bit NULL DEFAULT (0),
    [isProcessed] bit NULL DEFAULT (0)
);
CREATE TABLE [Tab] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [label] nvarchar(255) NULL,
    [objectID] int NULL,
    [target] nvarchar(255) NULL,
    [url] nvarchar(4000) NULL
);
CREATE TABLE [TabGrant] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [usertypeID] int NULL,
    [tabID] int NULL,
    [order] int NULL,
    [isHidden] bit NULL
);
CREATE TABLE [Task] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [userID] int NULL,
    [parentObjectID] int NULL,
    [parentID] int NULL,
    [isClosed] bit NULL,
    [isReminderSet] bit NULL,
    [subject] nvarchar(4000) NULL,
    [body] nvarchar(max) NULL,
    [starttime] datetime NULL,
    [endtime] datetime NULL,
    [reminderdatetime] datetime NULL,
    [status] nvarchar(255) NULL,
    [type] nvarchar(255) NULL,
    [priority] nvarchar(255) NULL
);
CREATE TABLE [TimeZone] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [organizationID] int NULL,
    [offset] float NULL,
    [label] nvarchar(255) NULL,
    [serverTimezoneID] nvarchar(255) NULL
);
CREATE TABLE [Transaction] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [isCompleted] bit NULL DEFAULT (0),
    [isError] bit NULL DEFAULT (0)
);
CREATE TABLE [TransactionAPIJobSetupJobAssignment] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [transactionID] int NULL,
    [order] int NULL,
    [processID] int NULL,
    [parentID] int NULL,
    [parentObjectID] int NULL,
    [apiJobSetupID] int NULL
);
CREATE TABLE [TransactionEmailNotificationJobAssignment] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [transactionID] int NULL,
    [order] int NULL,
    [processID] int NULL,
    [parentID] int NULL,
    [parentObjectID] int NULL,
    [emailTemplateID] int NULL,
    [sendEmailFromAddress] nvarchar(255) NULL,
    [toAddress] nvarchar(255) NULL
);
CREATE TABLE [TransactionFieldUpdateJobAssignment] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [transactionID] int NULL,
    [order] int NULL,
    [processID] int NULL,
    [parentID] int NULL,
    [parentObjectID] int NULL,
    [fieldID] int NULL,
    [value] nvarchar(4000) NULL
);
CREATE TABLE [Translation] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [objectID] int NULL,
    [recordID] int NULL,
    [languageID] int NULL,
    [label] nvarchar(max) NULL,
    [pluralLabel] nvarchar(max) NULL
);
CREATE TABLE [User] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] AS (CONCAT([firstname], ' ', [lastname])),
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [isLocked] bit NULL DEFAULT (0),
    [firstname] nvarchar(255) NULL,
    [lastname] nvarchar(255) NULL,
    [username] nvarchar(255) NULL,
    [password] nvarchar(4000) NULL,
    [phone] nvarchar(255) NULL,
    [email] nvarchar(255) NULL,
    [usertypeID] int NULL,
    [userroleID] int NULL,
    [callcenterID] int NULL,
    [agenttypeID] int NULL,
    [managerID] int NULL,
    [timeZoneID] int NULL,
    [languageID] int NULL,
    [localeID] int NULL,
    [isDeveloper] bit NULL DEFAULT (0),
    [associatedGroupID] int NULL,
    [lastLoginDate] datetime NULL
);
CREATE TABLE [UserRole] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [label] nvarchar(255) NULL,
    [parentID] int NULL,
    [associatedGroupID] int NULL
);
CREATE TABLE [UserToken] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [userID] int NULL,
    [type] nvarchar(255) NULL,
    [token] nvarchar(255) NULL,
    [numberOfDaysToExpire] int NULL
);
CREATE TABLE [UserType] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [label] nvarchar(255) NULL,
    [parentID] int NULL
);
CREATE TABLE [Validation] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [objectID] int NULL,
    [criteriaID] int NULL,
    [message] nvarchar(4000) NULL,
    [label] nvarchar(255) NULL,
    [create] bit NULL,
    [update] bit NULL,
    [delete] bit NULL,
    [isSystem] bit NULL
);
CREATE TABLE [AggregateFunction] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [guID] nvarchar(50) NOT NULL DEFAULT (NEWID()),
    [name] nvarchar(255) NULL,
    [description] nvarchar(max) NULL,
    [ownerID] int NULL,
    [createdByID] int NULL,
    [lastModifiedByID] int NULL,
    [createdDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [lastModifiedDate] datetime NOT NULL DEFAULT (GETUTCDATE()),
    [isActive] bit NOT NULL DEFAULT (1),
    [isDeleted] bit NOT NULL DEFAULT (0),
    [label] nvarchar(255) NULL,
    [fieldTypeID] int NULL
);
GO

CREATE VIEW [vwAgentType] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[GuID] AS EmailSupportEmailServiceAddress__GuID,
    j1.[Name] AS EmailSupportEmailServiceAddress__Name
FROM [AgentType] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [EmailServiceAddress] j1 ON j1.[ID] = x.[EmailSupportEmailServiceAddressID];
GO

CREATE VIEW [vwAnnouncement] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID
FROM [Announcement] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID];
GO

CREATE VIEW [vwAnnouncementAccess] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[Name] AS announcement__Name,
    j2.[Name] AS group__Name
FROM [AnnouncementAccess] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [Announcement] j1 ON j1.[ID] = x.[announcementID]
LEFT JOIN [Group] j2 ON j2.[ID] = x.[groupID];
GO

CREATE VIEW [vwAPIJob] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[GuID] AS apiJobType__GuID,
    j1.[Name] AS apiJobType__Name,
    j1.[Label] AS apiJobType__Label
FROM [APIJob] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [APIJobType] j1 ON j1.[ID] = x.[apiJobTypeID];
GO

CREATE VIEW [vwAPIJobSetup] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[GuID] AS apiJobType__GuID,
    j1.[Name] AS apiJobType__Name,
    j1.[Label] AS apiJobType__Label
FROM [APIJobSetup] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [APIJobType] j1 ON j1.[ID] = x.[apiJobTypeID];
GO

CREATE VIEW [vwAPIJobType] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[Name] AS sourceObject__Name,
    j1.[Label] AS sourceObject__Label
FROM [APIJobType] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [Object] j1 ON j1.[ID] = x.[sourceObjectID];
GO

CREATE VIEW [vwApp] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID
FROM [App] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID];
GO

CREATE VIEW [vwAppGrant] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[Name] AS App__Name,
    j1.[Label] AS App__Label,
    j1.[Target] AS App__Target,
    j1.[URL] AS App__URL,
    j2.[Name] AS usertype__Name
FROM [AppGrant] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [App] j1 ON j1.[ID] = x.[appID]
LEFT JOIN [UserType] j2 ON j2.[ID] = x.[usertypeID];
GO

CREATE VIEW [vwArea] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[Name] AS organization__Name,
    j1.[Code] AS organization__Code
FROM [Area] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [Organization] j1 ON j1.[ID] = x.[organizationID];
GO

CREATE VIEW [vwAttachment] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[Name] AS parentObject__Name,
    j1.[Label] AS parentObject__Label
FROM [Attachment] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [Object] j1 ON j1.[ID] = x.[parentObjectID];
GO

CREATE VIEW [vwButton] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[GuID] AS object__GuID,
    j1.[Name] AS object__Name,
    j1.[Label] AS object__Label,
    j1.[PluralLabel] AS object__PluralLabel
FROM [Button] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [Object] j1 ON j1.[ID] = x.[objectID];
GO

CREATE VIEW [vwCallCenter] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID
FROM [CallCenter] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID];
GO

CREATE VIEW [vwComponent] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID
FROM [Component] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID];
GO

CREATE VIEW [vwCallCenterAccess] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[Name] AS callcenter__Name,
    j1.[Label] AS callcenter__Label,
    j1.[Code] AS callcenter__Code,
    j2.[Name] AS group__Name
FROM [CallCenterAccess] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [CallCenter] j1 ON j1.[ID] = x.[callcenterID]
LEFT JOIN [Group] j2 ON j2.[ID] = x.[groupID];
GO

CREATE VIEW [vwCallCenterProductAssignment] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[Name] AS callcenter__Name
FROM [CallCenterProductAssignment] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [CallCenter] j1 ON j1.[ID] = x.[callcenterID];
GO

CREATE VIEW [vwChartType] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID
FROM [ChartType] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID];
GO

CREATE VIEW [vwCore] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[Name] AS guestUser__Name,
    j1.[Email] AS guestUser__Email,
    j2.[Name] AS administrator__Name,
    j2.[Email] AS administrator__Email,
    j3.[GuID] AS timezone__GuID,
    j3.[Name] AS timezone__Name,
    j3.[Label] AS timezone__Label,
    j3.[Offset] AS timezone__Offset,
    j4.[GuID] AS language__GuID,
    j4.[Name] AS language__Name,
    j4.[Label] AS language__Label,
    j5.[GuID] AS locale__GuID,
    j5.[Name] AS locale__Name,
    j5.[Label] AS locale__Label,
    CONCAT(x.[smtpEmailServiceRoutingEmailLocal], '@', x.[smtpEmailServiceRoutingEmailDomain]) AS SMTPEmailServiceRoutingEmail__Name
FROM [Core] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [User] j1 ON j1.[ID] = x.[guestUserID]
LEFT JOIN [User] j2 ON j2.[ID] = x.[administratorID]
LEFT JOIN [TimeZone] j3 ON j3.[ID] = x.[timezoneID]
LEFT JOIN [Language] j4 ON j4.[ID] = x.[languageID]
LEFT JOIN [Locale] j5 ON j5.[ID] = x.[localeID];
GO

CREATE VIEW [vwCriteria] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[GuID] AS object__GuID,
    j1.[Name] AS object__Name,
    j1.[Label] AS object__Label,
    j1.[PluralLabel] AS object__PluralLabel
FROM [Criteria] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [Object] j1 ON j1.[ID] = x.[objectID];
GO

CREATE VIEW [vwCriteriaFilterAssignment] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[Name] AS Field__Name,
    j1.[Label] AS Field__Label,
    j1.[FieldTypeID] AS Field__FieldTypeID,
    j2.[Name] AS CriteriaOperator__Name,
    j2.[Label] AS CriteriaOperator__Label,
    j2.[Logic] AS CriteriaOperator__Logic,
    j3.[Name] AS CriteriaFilterGroup__Name,
    j3.[Condition] AS CriteriaFilterGroup__Condition,
    j4.[Name] AS criteria__Name
FROM [CriteriaFilterAssignment] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [Field] j1 ON j1.[ID] = x.[fieldID]
LEFT JOIN [CriteriaOperator] j2 ON j2.[ID] = x.[criteriaOperatorID]
LEFT JOIN [CriteriaFilterGroup] j3 ON j3.[ID] = x.[criteriaFilterGroupID]
LEFT JOIN [Criteria] j4 ON j4.[ID] = x.[criteriaID];
GO

CREATE VIEW [vwCriteriaFilterGroup] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[Name] AS criteria__Name
FROM [CriteriaFilterGroup] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [Criteria] j1 ON j1.[ID] = x.[criteriaID];
GO

CREATE VIEW [vwCriteriaOperator] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID
FROM [CriteriaOperator] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID];
GO

CREATE VIEW [vwDaylightSavingTime] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[Name] AS timezone__Name
FROM [DaylightSavingTime] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [TimeZone] j1 ON j1.[ID] = x.[timezoneID];
GO

CREATE VIEW [vwDetailView] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[GuID] AS object__GuID,
    j1.[Name] AS object__Name,
    j1.[Label] AS object__Label,
    j1.[PluralLabel] AS object__PluralLabel,
    j2.[GuID] AS component__GuID,
    j2.[Name] AS component__Name,
    j2.[Label] AS component__Label
FROM [DetailView] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [Object] j1 ON j1.[ID] = x.[objectID]
LEFT JOIN [Component] j2 ON j2.[ID] = x.[componentID];
GO

CREATE VIEW [vwDetailViewButtonAssignment] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[Name] AS detailView__Name,
    j2.[GuID] AS button__GuID,
    j2.[Name] AS button__Name,
    j2.[Label] AS button__Label,
    j2.[Type] AS button__Type,
    j2.[URL] AS button__URL,
    j2.[JavaScript] AS button__JavaScript
FROM [DetailViewButtonAssignment] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [DetailView] j1 ON j1.[ID] = x.[detailViewID]
LEFT JOIN [Button] j2 ON j2.[ID] = x.[buttonID];
GO

CREATE VIEW [vwDetailViewFieldAssignment] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[GuID] AS field__GuID,
    j1.[Name] AS field__Name,
    j1.[Label] AS field__Label,
    j1.[DefaultValue] AS field__DefaultValue,
    j1.[HelpInfo] AS field__HelpInfo,
    j1.[FieldSize] AS field__FieldSize,
    j1.[FieldTypeID] AS field__FieldTypeID,
    j1.[IsRequired] AS field__IsRequired,
    j1.[IsEditable] AS field__IsEditable,
    j1.[IsSelectable] AS field__IsSelectable,
    j1.[IsFilterable] AS field__IsFilterable,
    j1.[IsAggregateable] AS field__IsAggregateable,
    j1.[IsUniqueEnforced] AS field__IsUniqueEnforced,
    j1.[ParentID] AS field__ParentID,
    j2.[GuID] AS field__Parent__GuID,
    j2.[Name] AS field__Parent__Name,
    j2.[Label] AS field__Parent__Label,
    j2.[ObjectID] AS field__Parent__ObjectID,
    j3.[GuID] AS field__Parent__Object__GuID,
    j3.[Name] AS field__Parent__Object__Name,
    j3.[Label] AS field__Parent__Object__Label,
    j4.[Name] AS detailViewSection__Name,
    j4.[Label] AS detailViewSection__Label
FROM [DetailViewFieldAssignment] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [Field] j1 ON j1.[ID] = x.[fieldID]
LEFT JOIN [Field] j2 ON j2.[ID] = j1.[parentID]
LEFT JOIN [Object] j3 ON j3.[ID] = j2.[objectID]
LEFT JOIN [DetailViewSection] j4 ON j4.[ID] = x.[detailViewSectionID];
GO

CREATE VIEW [vwDetailViewListAssignment] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[GuID] AS detailView__GuID,
    j1.[ID] AS detailView__ID,
    j1.[Name] AS detailView__Name,
    j1.[Label] AS detailView__Label,
    j1.[IsDefault] AS detailView__IsDefault,
    j1.[ComponentID] AS detailView__ComponentID,
    j2.[IsSystem] AS listView__IsSystem,
    j2.[GuID] AS listView__GuID,
    j2.[Name] AS listView__Name,
    j2.[Label] AS listView__Label,
    j2.[ObjectID] AS listView__ObjectID,
    j3.[GuID] AS parentField__GuID,
    j3.[Name] AS parentField__Name,
    j3.[Label] AS parentField__Label,
    j3.[FieldTypeID] AS parentField__FieldTypeID,
    j3.[IsRequired] AS parentField__IsRequired
FROM [DetailViewListAssignment] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [DetailView] j1 ON j1.[ID] = x.[detailviewID]
LEFT JOIN [ListView] j2 ON j2.[ID] = x.[listviewID]
LEFT JOIN [Field] j3 ON j3.[ID] = x.[parentFieldID];
GO

CREATE VIEW [vwDetailViewListButtonAssignment] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[GuID] AS button__GuID,
    j1.[Name] AS button__Name,
    j1.[Label] AS button__Label,
    j1.[Type] AS button__Type,
    j1.[URL] AS button__URL,
    j1.[JavaScript] AS button__JavaScript
FROM [DetailViewListButtonAssignment] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [Button] j1 ON j1.[ID] = x.[buttonID];
GO

CREATE VIEW [vwDetailViewSection] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[Name] AS detailView__Name,
    j1.[Label] AS detailView__Label
FROM [DetailViewSection] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [DetailView] j1 ON j1.[ID] = x.[detailViewID];
GO

CREATE VIEW [vwEmailMessage] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[Name] AS parentObject__Name,
    j1.[Label] AS parentObject__Label
FROM [EmailMessage] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [Object] j1 ON j1.[ID] = x.[parentObjectID];
GO

CREATE VIEW [vwEmailNotification] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[GuID] AS object__GuID,
    j1.[Name] AS object__Name,
    j1.[Label] AS object__Label,
    j1.[PluralLabel] AS object__PluralLabel,
    j2.[Name] AS emailTemplate__Name
FROM [EmailNotification] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [Object] j1 ON j1.[ID] = x.[objectID]
LEFT JOIN [EmailTemplate] j2 ON j2.[ID] = x.[emailTemplateID];
GO

CREATE VIEW [vwEmailNotificationRecipientAssignment] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[Name] AS Group__Name,
    j1.[Type] AS Group__Type,
    j2.[Name] AS Field__Name,
    j2.[FieldTypeID] AS Field__FieldTypeID,
    j2.[ParentID] AS Field__ParentID,
    j3.[Name] AS EmailServiceAddress__Name,
    j3.[RoutingEmailLocal] AS EmailServiceAddress__RoutingEmailLocal,
    j3.[RoutingEmailDomain] AS EmailServiceAddress__RoutingEmailDomain,
    CASE WHEN j3.[ID] IS NULL THEN NULL ELSE CONCAT(j3.[routingEmailLocal], '@', j3.[routingEmailDomain]) END AS EmailServiceAddress__RoutingEmail__Name
FROM [EmailNotificationRecipientAssignment] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [Group] j1 ON j1.[ID] = x.[groupID]
LEFT JOIN [Field] j2 ON j2.[ID] = x.[fieldID]
LEFT JOIN [EmailServiceAddress] j3 ON j3.[ID] = x.[emailserviceaddressID];
GO

CREATE VIEW [vwEmailServiceAddress] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID
FROM [EmailServiceAddress] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID];
GO

CREATE VIEW [vwEmailTemplate] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID
FROM [EmailTemplate] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID];
GO

CREATE VIEW [vwError] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID
FROM [Error] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID];
GO

CREATE VIEW [vwField] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[Name] AS fieldType__Name,
    j1.[Label] AS fieldType__Label,
    j2.[Name] AS object__Name,
    j2.[Label] AS object__Label,
    j2.[PluralLabel] AS object__PluralLabel,
    j2.[IsPublic] AS object__IsPublic,
    j2.[IsTranslatable] AS object__IsTranslatable,
    j3.[GuID] AS parent__GuID,
    j3.[Name] AS parent__Name,
    j3.[Label] AS parent__Label,
    j3.[ObjectID] AS parent__ObjectID,
    j4.[GuID] AS parent__Object__GuID,
    j4.[Name] AS parent__Object__Name,
    j4.[Label] AS parent__Object__Label,
    j4.[PluralLabel] AS parent__Object__PluralLabel,
    j4.[IsPublic] AS parent__Object__IsPublic,
    j4.[IsTranslatable] AS parent__Object__IsTranslatable
FROM [Field] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [FieldType] j1 ON j1.[ID] = x.[fieldTypeID]
LEFT JOIN [Object] j2 ON j2.[ID] = x.[objectID]
LEFT JOIN [Field] j3 ON j3.[ID] = x.[parentID]
LEFT JOIN [Object] j4 ON j4.[ID] = j3.[objectID];
GO

CREATE VIEW [vwFieldHistory] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[Name] AS field__Name,
    j1.[Label] AS field__Label,
    j2.[Name] AS parentObject__Name
FROM [FieldHistory] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [Field] j1 ON j1.[ID] = x.[fieldID]
LEFT JOIN [Object] j2 ON j2.[ID] = x.[parentObjectID];
GO

CREATE VIEW [vwFieldType] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID
FROM [FieldType] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID];
GO

CREATE VIEW [vwFieldUpdate] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[GuID] AS object__GuID,
    j1.[Name] AS object__Name,
    j1.[Label] AS object__Label,
    j1.[PluralLabel] AS object__PluralLabel,
    j2.[Name] AS field__Name,
    j2.[Label] AS field__Label
FROM [FieldUpdate] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [Object] j1 ON j1.[ID] = x.[objectID]
LEFT JOIN [Field] j2 ON j2.[ID] = x.[fieldID];
GO

CREATE VIEW [vwFieldValue] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[Name] AS field__Name,
    j1.[Label] AS field__Label,
    j1.[IsRequired] AS field__IsRequired,
    j1.[ObjectID] AS field__ObjectID,
    j2.[Name] AS field__object__Name,
    j2.[Label] AS field__object__Label,
    j2.[PluralLabel] AS field__object__PluralLabel
FROM [FieldValue] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [Field] j1 ON j1.[ID] = x.[fieldID]
LEFT JOIN [Object] j2 ON j2.[ID] = j1.[objectID];
GO

CREATE VIEW [vwGroup] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID
FROM [Group] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID];
GO

CREATE VIEW [vwGroupMember] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[Name] AS group__Name,
    j2.[Name] AS memberGroup__Name,
    j2.[Type] AS memberGroup__Type
FROM [GroupMember] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [Group] j1 ON j1.[ID] = x.[groupID]
LEFT JOIN [Group] j2 ON j2.[ID] = x.[memberGroupID];
GO

CREATE VIEW [vwHelpArticlePublication] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID
FROM [HelpArticlePublication] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID];
GO

CREATE VIEW [vwHelpArticlePublicationCategory] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID
FROM [HelpArticlePublicationCategory] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID];
GO

CREATE VIEW [vwHelpArticlePublicationView] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID
FROM [HelpArticlePublicationView] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID];
GO

CREATE VIEW [vwLabel] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID
FROM [Label] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID];
GO

CREATE VIEW [vwLanguage] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID
FROM [Language] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID];
GO

CREATE VIEW [vwListView] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[GuID] AS object__GuID,
    j1.[Name] AS object__Name,
    j1.[Label] AS object__Label,
    j1.[PluralLabel] AS object__PluralLabel,
    j2.[Name] AS criteria__Name,
    j2.[Condition] AS criteria__Condition,
    j3.[Name] AS orderByField__Name,
    j3.[Label] AS orderByField__Label,
    j4.[GuID] AS component__GuID,
    j4.[Name] AS component__Name,
    j4.[Label] AS component__Label,
    j5.[GuID] AS componentCallCenter__GuID,
    j5.[Name] AS componentCallCenter__Name,
    j5.[Label] AS componentCallCenter__Label
FROM [ListView] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [Object] j1 ON j1.[ID] = x.[objectID]
LEFT JOIN [Criteria] j2 ON j2.[ID] = x.[criteriaID]
LEFT JOIN [Field] j3 ON j3.[ID] = x.[orderByFieldID]
LEFT JOIN [Component] j4 ON j4.[ID] = x.[componentID]
LEFT JOIN [CallCenter] j5 ON j5.[ID] = x.[componentCallCenterID];
GO

CREATE VIEW [vwListViewAccess] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[Name] AS group__Name,
    j2.[Name] AS listview__Name
FROM [ListViewAccess] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [Group] j1 ON j1.[ID] = x.[groupID]
LEFT JOIN [ListView] j2 ON j2.[ID] = x.[listviewID];
GO

CREATE VIEW [vwListViewFieldAssignment] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[Name] AS field__Name,
    j1.[Label] AS field__Label
FROM [ListViewFieldAssignment] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [Field] j1 ON j1.[ID] = x.[fieldID];
GO

CREATE VIEW [vwListViewRecordCountUsage] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[Name] AS ListView__Name,
    j1.[ComponentID] AS ListView__ComponentID,
    j1.[ComponentCallCenterID] AS ListView__ComponentCallCenterID
FROM [ListViewRecordCountUsage] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [ListView] j1 ON j1.[ID] = x.[listviewID];
GO

CREATE VIEW [vwLocale] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID
FROM [Locale] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID];
GO

CREATE VIEW [vwLoginHistory] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[GuID] AS user__GuID,
    j1.[Name] AS user__Name
FROM [LoginHistory] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [User] j1 ON j1.[ID] = x.[userID];
GO

CREATE VIEW [vwObject] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[Name] AS objectType__Name
FROM [Object] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [ObjectType] j1 ON j1.[ID] = x.[objectTypeID];
GO

CREATE VIEW [vwObjectAccessSetup] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[GuID] AS object__GuID,
    j1.[Name] AS object__Name,
    j1.[Label] AS object__Label,
    j1.[PluralLabel] AS object__PluralLabel,
    j2.[Name] AS criteria__Name,
    j2.[Condition] AS criteria__Condition,
    j3.[GuID] AS shareToGroup__GuID,
    j3.[Name] AS shareToGroup__Name
FROM [ObjectAccessSetup] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [Object] j1 ON j1.[ID] = x.[objectID]
LEFT JOIN [Criteria] j2 ON j2.[ID] = x.[criteriaID]
LEFT JOIN [Group] j3 ON j3.[ID] = x.[shareToGroupID];
GO

CREATE VIEW [vwObjectGrant] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[Name] AS object__Name,
    j1.[Label] AS object__Label,
    j2.[Name] AS usertype__Name
FROM [ObjectGrant] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [Object] j1 ON j1.[ID] = x.[objectID]
LEFT JOIN [UserType] j2 ON j2.[ID] = x.[usertypeID];
GO

CREATE VIEW [vwObjectType] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID
FROM [ObjectType] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID];
GO

CREATE VIEW [vwOrganization] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID
FROM [Organization] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID];
GO

CREATE VIEW [vwPageOverride] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[GuID] AS object__GuID,
    j1.[Name] AS object__Name,
    j1.[Label] AS object__Label,
    j1.[PluralLabel] AS object__PluralLabel
FROM [PageOverride] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [Object] j1 ON j1.[ID] = x.[objectID];
GO

CREATE VIEW [vwPermission] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID
FROM [Permission] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID];
GO

CREATE VIEW [vwPermissionGrant] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[Name] AS permission__Name,
    j2.[Name] AS usertype__Name
FROM [PermissionGrant] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [Permission] j1 ON j1.[ID] = x.[permissionID]
LEFT JOIN [UserType] j2 ON j2.[ID] = x.[usertypeID];
GO

CREATE VIEW [vwPost] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID
FROM [Post] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID];
GO

CREATE VIEW [vwPostAccess] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[Name] AS group__Name
FROM [PostAccess] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [Group] j1 ON j1.[ID] = x.[groupID];
GO

CREATE VIEW [vwProcess] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[GuID] AS object__GuID,
    j1.[Name] AS object__Name,
    j1.[Label] AS object__Label,
    j1.[PluralLabel] AS object__PluralLabel,
    j2.[Name] AS criteria__Name,
    j2.[Condition] AS criteria__Condition
FROM [Process] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [Object] j1 ON j1.[ID] = x.[objectID]
LEFT JOIN [Criteria] j2 ON j2.[ID] = x.[criteriaID];
GO

CREATE VIEW [vwProcessAPIJobSetupAssignment] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[Name] AS APIJobSetup__Name,
    j1.[APIJobTypeID] AS APIJobSetup__APIJobTypeID
FROM [ProcessAPIJobSetupAssignment] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [APIJobSetup] j1 ON j1.[ID] = x.[apijobsetupID];
GO

CREATE VIEW [vwProcessEmailNotificationAssignment] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[Name] AS EmailNotification__Name
FROM [ProcessEmailNotificationAssignment] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [EmailNotification] j1 ON j1.[ID] = x.[emailnotificationID];
GO

CREATE VIEW [vwProcessFieldUpdateAssignment] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[Name] AS FieldUpdate__Name,
    j1.[FieldID] AS FieldUpdate__FieldID,
    j1.[Value] AS FieldUpdate__Value
FROM [ProcessFieldUpdateAssignment] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [FieldUpdate] j1 ON j1.[ID] = x.[fieldUpdateID];
GO

CREATE VIEW [vwRecordAccess] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID
FROM [RecordAccess] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID];
GO

CREATE VIEW [vwRecordType] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID
FROM [RecordType] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID];
GO

CREATE VIEW [vwReport] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[GuID] AS reportview__GuID,
    j1.[Name] AS reportview__Name,
    j1.[Label] AS reportview__Label
FROM [Report] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [ReportView] j1 ON j1.[ID] = x.[reportviewID];
GO

CREATE VIEW [vwReportType] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID
FROM [ReportType] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID];
GO

CREATE VIEW [vwReportView] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[GuID] AS object__GuID,
    j1.[Name] AS object__Name,
    j1.[Label] AS object__Label,
    j1.[PluralLabel] AS object__PluralLabel,
    j2.[Name] AS reportType__Name,
    j3.[Name] AS criteria__Name,
    j3.[Condition] AS criteria__Condition,
    j4.[Name] AS orderByField__Name,
    j4.[Label] AS orderByField__Label,
    j5.[Name] AS orderByField2__Name,
    j5.[Label] AS orderByField2__Label,
    j6.[Name] AS aggregateNestField__Name,
    j6.[Label] AS aggregateNestField__Label,
    j6.[FieldTypeID] AS aggregateNestField__FieldTypeID
FROM [ReportView] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [Object] j1 ON j1.[ID] = x.[objectID]
LEFT JOIN [ReportType] j2 ON j2.[ID] = x.[reportTypeID]
LEFT JOIN [Criteria] j3 ON j3.[ID] = x.[criteriaID]
LEFT JOIN [Field] j4 ON j4.[ID] = x.[orderByFieldID]
LEFT JOIN [Field] j5 ON j5.[ID] = x.[orderByField2ID]
LEFT JOIN [Field] j6 ON j6.[ID] = x.[aggregateNestFieldID];
GO

CREATE VIEW [vwReportViewAccess] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[Name] AS group__Name,
    j2.[Name] AS reportview__Name
FROM [ReportViewAccess] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [Group] j1 ON j1.[ID] = x.[groupID]
LEFT JOIN [ReportView] j2 ON j2.[ID] = x.[reportviewID];
GO

CREATE VIEW [vwReportViewChart] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[GuID] AS reportView__GuID,
    j1.[Name] AS reportView__Name,
    j1.[Label] AS reportView__Label,
    j2.[Name] AS chartType__Name,
    j2.[SettingName] AS chartType__SettingName
FROM [ReportViewChart] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [ReportView] j1 ON j1.[ID] = x.[reportviewID]
LEFT JOIN [ChartType] j2 ON j2.[ID] = x.[chartTypeID];
GO

CREATE VIEW [vwReportViewChartFieldAssignment] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID
FROM [ReportViewChartFieldAssignment] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID];
GO

CREATE VIEW [vwReportViewFieldAssignment] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[Name] AS field__Name,
    j1.[Label] AS field__Label
FROM [ReportViewFieldAssignment] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [Field] j1 ON j1.[ID] = x.[fieldID];
GO

CREATE VIEW [vwSystemJobRecordAccess] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID
FROM [SystemJobRecordAccess] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID];
GO

CREATE VIEW [vwTab] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[Name] AS object__Name,
    j1.[Label] AS object__Label,
    j1.[PluralLabel] AS object__PluralLabel
FROM [Tab] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [Object] j1 ON j1.[ID] = x.[objectID];
GO

CREATE VIEW [vwTabGrant] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[Name] AS Tab__Name,
    j1.[Label] AS Tab__Label,
    j1.[Target] AS Tab__Target,
    j1.[URL] AS Tab__URL,
    j2.[Name] AS usertype__Name
FROM [TabGrant] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [Tab] j1 ON j1.[ID] = x.[tabID]
LEFT JOIN [UserType] j2 ON j2.[ID] = x.[usertypeID];
GO

CREATE VIEW [vwTask] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[GuID] AS user__GuID,
    j1.[Name] AS user__Name,
    j2.[GuID] AS parentObject__GuID,
    j2.[Name] AS parentObject__Name,
    j2.[Label] AS parentObject__Label,
    j2.[PluralLabel] AS parentObject__PluralLabel
FROM [Task] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [User] j1 ON j1.[ID] = x.[userID]
LEFT JOIN [Object] j2 ON j2.[ID] = x.[parentObjectID];
GO

CREATE VIEW [vwTimeZone] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[Name] AS organization__Name,
    j1.[Code] AS organization__Code
FROM [TimeZone] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [Organization] j1 ON j1.[ID] = x.[organizationID];
GO

CREATE VIEW [vwTransaction] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID
FROM [Transaction] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID];
GO

CREATE VIEW [vwTransactionAPIJobSetupJobAssignment] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[Name] AS APIJobSetup__Name,
    j1.[APIJobTypeID] AS APIJobSetup__APIJobTypeID
FROM [TransactionAPIJobSetupJobAssignment] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [APIJobSetup] j1 ON j1.[ID] = x.[apiJobSetupID];
GO

CREATE VIEW [vwTransactionEmailNotificationJobAssignment] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID
FROM [TransactionEmailNotificationJobAssignment] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID];
GO

CREATE VIEW [vwTransactionFieldUpdateJobAssignment] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[Name] AS Field__Name,
    j1.[Label] AS Field__Label
FROM [TransactionFieldUpdateJobAssignment] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [Field] j1 ON j1.[ID] = x.[fieldID];
GO

CREATE VIEW [vwTranslation] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[Name] AS Language__Name,
    j2.[Name] AS Object__Name,
    j2.[IsTranslatable] AS Object__IsTranslatable
FROM [Translation] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [Language] j1 ON j1.[ID] = x.[languageID]
LEFT JOIN [Object] j2 ON j2.[ID] = x.[objectID]
WHERE j2.[isTranslatable] = 1;
GO

CREATE VIEW [vwUser] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[Name] AS userType__Name,
    j1.[Label] AS userType__Label,
    j2.[Name] AS userRole__Name,
    j2.[Label] AS userRole__Label,
    j2.[AssociatedGroupID] AS userRole__AssociatedGroupID,
    j3.[Name] AS callCenter__Name,
    j3.[Label] AS callCenter__Label,
    j3.[Code] AS callCenter__Code,
    j3.[CurrencyIsoCode] AS callCenter__CurrencyIsoCode,
    j4.[Name] AS manager__Name,
    j5.[Name] AS agentType__Name,
    j5.[Label] AS agentType__Label,
    j5.[EmailSupportEmailServiceAddressID] AS agentType__EmailSupportEmailServiceAddressID,
    j6.[GuID] AS agentType__EmailSupportEmailServiceAddress__GuID,
    j6.[Name] AS agentType__EmailSupportEmailServiceAddress__Name,
    j6.[RoutingEmailLocal] AS agentType__EmailSupportEmailServiceAddress__RoutingEmailLocal,
    j6.[RoutingEmailDomain] AS agentType__EmailSupportEmailServiceAddress__RoutingEmailDomain,
    j7.[Name] AS timeZone__Name,
    j7.[Label] AS timeZone__Label,
    j7.[Offset] AS timeZone__Offset,
    j7.[ServerTimezoneID] AS timeZone__ServerTimezoneID,
    j8.[Name] AS language__Name,
    j8.[Label] AS language__Label,
    j8.[Code] AS language__Code,
    j9.[Name] AS locale__Name,
    j9.[Label] AS locale__Label,
    j9.[DateFormat] AS locale__DateFormat,
    j9.[TimeFormat] AS locale__TimeFormat,
    j9.[CultureName] AS locale__CultureName,
    j10.[Name] AS associatedGroup__Name
FROM [User] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [UserType] j1 ON j1.[ID] = x.[usertypeID]
LEFT JOIN [UserRole] j2 ON j2.[ID] = x.[userroleID]
LEFT JOIN [CallCenter] j3 ON j3.[ID] = x.[callcenterID]
LEFT JOIN [User] j4 ON j4.[ID] = x.[managerID]
LEFT JOIN [AgentType] j5 ON j5.[ID] = x.[agenttypeID]
LEFT JOIN [EmailServiceAddress] j6 ON j6.[ID] = j5.[EmailSupportEmailServiceAddressID]
LEFT JOIN [TimeZone] j7 ON j7.[ID] = x.[timeZoneID]
LEFT JOIN [Language] j8 ON j8.[ID] = x.[languageID]
LEFT JOIN [Locale] j9 ON j9.[ID] = x.[localeID]
LEFT JOIN [Group] j10 ON j10.[ID] = x.[associatedGroupID];
GO

CREATE VIEW [vwUserRole] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[Name] AS parent__Name,
    j1.[Label] AS parent__Label,
    j2.[Name] AS associatedGroup__Name
FROM [UserRole] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [UserRole] j1 ON j1.[ID] = x.[parentID]
LEFT JOIN [Group] j2 ON j2.[ID] = x.[associatedGroupID];
GO

CREATE VIEW [vwUserToken] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[Name] AS user__Name
FROM [UserToken] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [User] j1 ON j1.[ID] = x.[userID];
GO

CREATE VIEW [vwUserType] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[Name] AS parent__Name,
    j1.[Label] AS parent__Label
FROM [UserType] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [UserType] j1 ON j1.[ID] = x.[parentID];
GO

CREATE VIEW [vwValidation] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[GuID] AS object__GuID,
    j1.[Name] AS object__Name,
    j1.[Label] AS object__Label,
    j1.[PluralLabel] AS object__PluralLabel,
    j2.[Name] AS criteria__Name,
    j2.[Condition] AS criteria__Condition
FROM [Validation] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [Object] j1 ON j1.[ID] = x.[objectID]
LEFT JOIN [Criteria] j2 ON j2.[ID] = x.[criteriaID];
GO

CREATE VIEW [vwAggregateFunction] AS
SELECT x.*,
    ow.[name] AS owner__Name,
    ow.[guID] AS owner__GuID,
    cb.[name] AS createdBy__Name,
    cb.[guID] AS createdBy__GuID,
    lm.[name] AS lastModifiedBy__Name,
    lm.[guID] AS lastModifiedBy__GuID,
    j1.[Name] AS fieldType__Name,
    j1.[Label] AS fieldType__Label
FROM [AggregateFunction] x
LEFT JOIN [User] ow ON ow.[ID] = x.[ownerID]
LEFT JOIN [User] cb ON cb.[ID] = x.[createdByID]
LEFT JOIN [User] lm ON lm.[ID] = x.[lastModifiedByID]
LEFT JOIN [FieldType] j1 ON j1.[ID] = x.[fieldTypeID];
GO


-- Hierarchies: RecordID is an ancestor, LinkID each of its descendants (children, grandchildren ...).
CREATE VIEW [vwUserRoleParentHierarchyLink] AS
WITH h ([RecordID], [LinkID]) AS (
    SELECT r.[parentID], r.[ID] FROM [UserRole] r WHERE r.[parentID] IS NOT NULL
    UNION ALL
    SELECT h.[RecordID], r.[ID] FROM h INNER JOIN [UserRole] r ON r.[parentID] = h.[LinkID]
)
SELECT DISTINCT [RecordID], [LinkID] FROM h;
GO

CREATE VIEW [vwUserTypeParentHierarchyLink] AS
WITH h ([RecordID], [LinkID]) AS (
    SELECT t.[parentID], t.[ID] FROM [UserType] t WHERE t.[parentID] IS NOT NULL
    UNION ALL
    SELECT h.[RecordID], t.[ID] FROM h INNER JOIN [UserType] t ON t.[parentID] = h.[LinkID]
)
SELECT DISTINCT [RecordID], [LinkID] FROM h;
GO

-- RecordID is a group, LinkID each group that is a member of it, directly or through other groups.
CREATE VIEW [vwGroupMemberHierarchyLink] AS
WITH h ([RecordID], [LinkID]) AS (
    SELECT m.[groupID], m.[memberGroupID] FROM [GroupMember] m WHERE m.[isActive] = 1
    UNION ALL
    SELECT h.[RecordID], m.[memberGroupID] FROM h INNER JOIN [GroupMember] m ON m.[groupID] = h.[LinkID] AND m.[isActive] = 1
)
SELECT DISTINCT [RecordID], [LinkID] FROM h;
GO

-- The groups a user belongs to: his own group, his role's group, the groups of the roles below his
-- role, and every group that holds one of those as a member.
CREATE VIEW [vwUserAssociatedGroup] AS
WITH b ([UserID], [GroupID]) AS (
    SELECT u.[ID], u.[associatedGroupID] FROM [User] u WHERE u.[associatedGroupID] IS NOT NULL
    UNION
    SELECT u.[ID], r.[associatedGroupID] FROM [User] u INNER JOIN [UserRole] r ON r.[ID] = u.[userroleID] WHERE r.[associatedGroupID] IS NOT NULL
    UNION
    SELECT u.[ID], r.[associatedGroupID] FROM [User] u
        INNER JOIN [vwUserRoleParentHierarchyLink] l ON l.[RecordID] = u.[userroleID]
        INNER JOIN [UserRole] r ON r.[ID] = l.[LinkID]
        WHERE r.[associatedGroupID] IS NOT NULL
)
SELECT [UserID], [GroupID] FROM b
UNION
SELECT b.[UserID], l.[RecordID] FROM b INNER JOIN [vwGroupMemberHierarchyLink] l ON l.[LinkID] = b.[GroupID];
GO

-- Record-level access: one row per record and group that may read it.
CREATE VIEW [vwAccess] AS
SELECT [objectID] AS [ObjectID], [recordID] AS [RecordID], [groupID] AS [GroupID], [isWriteAllowed] AS [IsWriteAllowed]
FROM [RecordAccess] WHERE [isActive] = 1;
GO

-- The owner of every record of the objects whose access is enforced.
CREATE VIEW [vwRecordOwner] AS
SELECT o.[ID] AS [ObjectID], x.[ID] AS [RecordID], x.[ownerID] AS [OwnerID] FROM [Announcement] x INNER JOIN [Object] o ON o.[name] = 'Announcement'
UNION ALL
SELECT o.[ID] AS [ObjectID], x.[ID] AS [RecordID], x.[ownerID] AS [OwnerID] FROM [Attachment] x INNER JOIN [Object] o ON o.[name] = 'Attachment'
UNION ALL
SELECT o.[ID] AS [ObjectID], x.[ID] AS [RecordID], x.[ownerID] AS [OwnerID] FROM [CallCenter] x INNER JOIN [Object] o ON o.[name] = 'CallCenter'
UNION ALL
SELECT o.[ID] AS [ObjectID], x.[ID] AS [RecordID], x.[ownerID] AS [OwnerID] FROM [EmailMessage] x INNER JOIN [Object] o ON o.[name] = 'EmailMessage'
UNION ALL
SELECT o.[ID] AS [ObjectID], x.[ID] AS [RecordID], x.[ownerID] AS [OwnerID] FROM [Organization] x INNER JOIN [Object] o ON o.[name] = 'Organization'
UNION ALL
SELECT o.[ID] AS [ObjectID], x.[ID] AS [RecordID], x.[ownerID] AS [OwnerID] FROM [Post] x INNER JOIN [Object] o ON o.[name] = 'Post'
UNION ALL
SELECT o.[ID] AS [ObjectID], x.[ID] AS [RecordID], x.[ownerID] AS [OwnerID] FROM [Task] x INNER JOIN [Object] o ON o.[name] = 'Task';
GO

-- The records whose labels can be translated, of every translatable object.
CREATE VIEW [vwTranslatableRecord] AS
SELECT o.[ID] AS [ObjectID], x.[ID] AS [RecordID], x.[name] AS [Name], x.[label] AS [Label], x.[pluralLabel] AS [PluralLabel] FROM [Object] x INNER JOIN [Object] o ON o.[name] = 'Object'
UNION ALL
SELECT o.[ID] AS [ObjectID], x.[ID] AS [RecordID], x.[name] AS [Name], x.[label] AS [Label], x.[label] AS [PluralLabel] FROM [Field] x INNER JOIN [Object] o ON o.[name] = 'Field'
UNION ALL
SELECT o.[ID] AS [ObjectID], x.[ID] AS [RecordID], x.[name] AS [Name], x.[label] AS [Label], x.[label] AS [PluralLabel] FROM [Label] x INNER JOIN [Object] o ON o.[name] = 'Label'
UNION ALL
SELECT o.[ID] AS [ObjectID], x.[ID] AS [RecordID], x.[name] AS [Name], x.[label] AS [Label], x.[label] AS [PluralLabel] FROM [App] x INNER JOIN [Object] o ON o.[name] = 'App'
UNION ALL
SELECT o.[ID] AS [ObjectID], x.[ID] AS [RecordID], x.[name] AS [Name], x.[label] AS [Label], x.[label] AS [PluralLabel] FROM [Tab] x INNER JOIN [Object] o ON o.[name] = 'Tab'
UNION ALL
SELECT o.[ID] AS [ObjectID], x.[ID] AS [RecordID], x.[name] AS [Name], x.[label] AS [Label], x.[label] AS [PluralLabel] FROM [Component] x INNER JOIN [Object] o ON o.[name] = 'Component'
UNION ALL
SELECT o.[ID] AS [ObjectID], x.[ID] AS [RecordID], x.[name] AS [Name], x.[label] AS [Label], x.[label] AS [PluralLabel] FROM [Button] x INNER JOIN [Object] o ON o.[name] = 'Button'
UNION ALL
SELECT o.[ID] AS [ObjectID], x.[ID] AS [RecordID], x.[name] AS [Name], x.[label] AS [Label], x.[label] AS [PluralLabel] FROM [CallCenter] x INNER JOIN [Object] o ON o.[name] = 'CallCenter'
UNION ALL
SELECT o.[ID] AS [ObjectID], x.[ID] AS [RecordID], x.[name] AS [Name], x.[label] AS [Label], x.[label] AS [PluralLabel] FROM [AgentType] x INNER JOIN [Object] o ON o.[name] = 'AgentType'
UNION ALL
SELECT o.[ID] AS [ObjectID], x.[ID] AS [RecordID], x.[name] AS [Name], x.[label] AS [Label], x.[label] AS [PluralLabel] FROM [ListView] x INNER JOIN [Object] o ON o.[name] = 'ListView'
UNION ALL
SELECT o.[ID] AS [ObjectID], x.[ID] AS [RecordID], x.[name] AS [Name], x.[label] AS [Label], x.[label] AS [PluralLabel] FROM [DetailView] x INNER JOIN [Object] o ON o.[name] = 'DetailView'
UNION ALL
SELECT o.[ID] AS [ObjectID], x.[ID] AS [RecordID], x.[name] AS [Name], x.[label] AS [Label], x.[label] AS [PluralLabel] FROM [ReportView] x INNER JOIN [Object] o ON o.[name] = 'ReportView'
UNION ALL
SELECT o.[ID] AS [ObjectID], x.[ID] AS [RecordID], x.[name] AS [Name], x.[label] AS [Label], x.[label] AS [PluralLabel] FROM [ReportViewChart] x INNER JOIN [Object] o ON o.[name] = 'ReportViewChart'
UNION ALL
SELECT o.[ID] AS [ObjectID], x.[ID] AS [RecordID], x.[name] AS [Name], x.[label] AS [Label], x.[label] AS [PluralLabel] FROM [Process] x INNER JOIN [Object] o ON o.[name] = 'Process'
UNION ALL
SELECT o.[ID] AS [ObjectID], x.[ID] AS [RecordID], x.[name] AS [Name], x.[label] AS [Label], x.[label] AS [PluralLabel] FROM [Validation] x INNER JOIN [Object] o ON o.[name] = 'Validation'
UNION ALL
SELECT o.[ID] AS [ObjectID], x.[ID] AS [RecordID], x.[name] AS [Name], x.[label] AS [Label], x.[label] AS [PluralLabel] FROM [UserRole] x INNER JOIN [Object] o ON o.[name] = 'UserRole'
UNION ALL
SELECT o.[ID] AS [ObjectID], x.[ID] AS [RecordID], x.[name] AS [Name], x.[label] AS [Label], x.[label] AS [PluralLabel] FROM [UserType] x INNER JOIN [Object] o ON o.[name] = 'UserType'
UNION ALL
SELECT o.[ID] AS [ObjectID], x.[ID] AS [RecordID], x.[name] AS [Name], x.[label] AS [Label], x.[label] AS [PluralLabel] FROM [FieldValue] x INNER JOIN [Object] o ON o.[name] = 'FieldValue'
UNION ALL
SELECT o.[ID] AS [ObjectID], x.[ID] AS [RecordID], x.[name] AS [Name], x.[label] AS [Label], x.[label] AS [PluralLabel] FROM [Language] x INNER JOIN [Object] o ON o.[name] = 'Language'
UNION ALL
SELECT o.[ID] AS [ObjectID], x.[ID] AS [RecordID], x.[name] AS [Name], x.[label] AS [Label], x.[label] AS [PluralLabel] FROM [Core] x INNER JOIN [Object] o ON o.[name] = 'Core';
GO

CREATE PROCEDURE [spGetUserAssociatedGroup] @UserID int AS
BEGIN
    SET NOCOUNT ON;
    SELECT DISTINCT [GroupID] FROM [vwUserAssociatedGroup] WHERE [UserID] = @UserID;
END
GO

CREATE PROCEDURE [spGetUserRecordAccess] @UserID int, @ObjectID int, @RecordID int, @FilterUserKeyword nvarchar(255) = '' AS
BEGIN
    SET NOCOUNT ON;
    SELECT u.[ID] AS [UserID], u.[name] AS [User__Name], CAST(MAX(CAST(a.[IsWriteAllowed] AS int)) AS bit) AS [IsWriteAllowed]
    FROM [vwAccess] a
        INNER JOIN [vwUserAssociatedGroup] g ON g.[GroupID] = a.[GroupID]
        INNER JOIN [User] u ON u.[ID] = g.[UserID]
    WHERE a.[ObjectID] = @ObjectID AND a.[RecordID] = @RecordID AND u.[isActive] = 1
        AND (ISNULL(@FilterUserKeyword, '') = '' OR u.[name] LIKE CONCAT('%', @FilterUserKeyword, '%'))
    GROUP BY u.[ID], u.[name]
    ORDER BY CASE WHEN u.[ID] = @UserID THEN 0 ELSE 1 END, u.[name];
END
GO

CREATE PROCEDURE [spGetIsAccessEnforceable] @ObjectName nvarchar(255), @IsAccessEnforceable bit OUTPUT AS
BEGIN
    SET NOCOUNT ON;
    SET @IsAccessEnforceable = CASE WHEN EXISTS (SELECT [ID] FROM [Object] WHERE [name] = @ObjectName AND [objectTypeID] = 1 AND [isActive] = 1 AND [isSetup] = 0) THEN 1 ELSE 0 END;
END
GO

-- Reads are restricted for enforceable objects that are not public, unless the user has FullControl.
CREATE PROCEDURE [spGetIsAccessEnforced] @ObjectName nvarchar(255), @UserID int, @IsAccessEnforced bit OUTPUT AS
BEGIN
    SET NOCOUNT ON;
    SET @IsAccessEnforced = CASE WHEN EXISTS (SELECT [ID] FROM [Object] WHERE [name] = @ObjectName AND [objectTypeID] = 1 AND [isActive] = 1 AND [isSetup] = 0 AND [isPublic] = 0)
        AND NOT EXISTS (SELECT u.[ID] FROM [User] u
            INNER JOIN [PermissionGrant] g ON g.[usertypeID] = u.[usertypeID] AND g.[isActive] = 1
            INNER JOIN [Permission] p ON p.[ID] = g.[permissionID]
            WHERE u.[ID] = @UserID AND p.[name] = 'FullControl') THEN 1 ELSE 0 END;
END
GO

CREATE PROCEDURE [spProcessAPIJobSetup] @APIJobTypeID int, @UserID int, @RecordID int AS
BEGIN
    SET NOCOUNT ON;
    INSERT INTO [APIJob] ([name], [label], [ownerID], [createdByID], [lastModifiedByID], [apiJobTypeID], [recordID], [status])
    SELECT t.[name], t.[label], @UserID, @UserID, @UserID, t.[ID], @RecordID, 'New' FROM [APIJobType] t WHERE t.[ID] = @APIJobTypeID;
    SELECT ISNULL(SCOPE_IDENTITY(), 0);
END
GO

-- The delete procedures return 1 when the row existed and 0 otherwise.
CREATE PROCEDURE [spDeleteValidation] @validationID int, @userID int AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @found int;
    SET @found = (SELECT COUNT(*) FROM [Validation] WHERE [ID] = @validationID);
    DELETE FROM [Validation] WHERE [ID] = @validationID;
    SELECT @found;
END
GO

CREATE PROCEDURE [spDeleteFieldUpdate] @fieldupdateID int, @userID int AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @found int;
    SET @found = (SELECT COUNT(*) FROM [FieldUpdate] WHERE [ID] = @fieldupdateID);
    DELETE FROM [ProcessFieldUpdateAssignment] WHERE [fieldUpdateID] = @fieldupdateID;
    DELETE FROM [FieldUpdate] WHERE [ID] = @fieldupdateID;
    SELECT @found;
END
GO

CREATE PROCEDURE [spDeleteProcess] @processID int, @userID int AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @found int;
    SET @found = (SELECT COUNT(*) FROM [Process] WHERE [ID] = @processID);
    DELETE FROM [ProcessEmailNotificationAssignment] WHERE [processID] = @processID;
    DELETE FROM [ProcessFieldUpdateAssignment] WHERE [processID] = @processID;
    DELETE FROM [ProcessAPIJobSetupAssignment] WHERE [processID] = @processID;
    DELETE FROM [Process] WHERE [ID] = @processID;
    SELECT @found;
END
GO

CREATE PROCEDURE [spDeleteEmailNotification] @emailnotificationID int, @userID int AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @found int;
    SET @found = (SELECT COUNT(*) FROM [EmailNotification] WHERE [ID] = @emailnotificationID);
    DELETE FROM [EmailNotificationRecipientAssignment] WHERE [emailnotificationID] = @emailnotificationID;
    DELETE FROM [ProcessEmailNotificationAssignment] WHERE [emailnotificationID] = @emailnotificationID;
    DELETE FROM [EmailNotification] WHERE [ID] = @emailnotificationID;
    SELECT @found;
END
GO

CREATE PROCEDURE [spDeleteReportViewChart] @reportviewchartID int, @userID int AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @found int;
    SET @found = (SELECT COUNT(*) FROM [ReportViewChart] WHERE [ID] = @reportviewchartID);
    DELETE FROM [ReportViewChartFieldAssignment] WHERE [reportviewchartID] = @reportviewchartID;
    DELETE FROM [ReportViewChart] WHERE [ID] = @reportviewchartID;
    SELECT @found;
END
GO

CREATE PROCEDURE [spDeleteObjectAccessSetup] @objectAccessSetupID int, @userID int AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @found int;
    SET @found = (SELECT COUNT(*) FROM [ObjectAccessSetup] WHERE [ID] = @objectAccessSetupID);
    DELETE FROM [RecordAccess] WHERE [objectAccessSetupID] = @objectAccessSetupID;
    DELETE FROM [ObjectAccessSetup] WHERE [ID] = @objectAccessSetupID;
    SELECT @found;
END
GO

CREATE PROCEDURE [spDeleteListView] @listviewID int, @userID int AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @found int;
    SET @found = (SELECT COUNT(*) FROM [ListView] WHERE [ID] = @listviewID);
    DELETE FROM [ListViewAccess] WHERE [listviewID] = @listviewID;
    DELETE FROM [ListViewFieldAssignment] WHERE [listviewID] = @listviewID;
    DELETE FROM [ListViewRecordCountUsage] WHERE [listviewID] = @listviewID;
    DELETE FROM [DetailViewListAssignment] WHERE [listviewID] = @listviewID;
    DELETE FROM [ListView] WHERE [ID] = @listviewID;
    SELECT @found;
END
GO

-- Copies a report view with its columns and charts under a new name and label; returns the new ID.
CREATE PROCEDURE [spCloneReportView] @reportviewID int, @name nvarchar(255), @description nvarchar(max), @label nvarchar(255), @userID int AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @newID int;
    INSERT INTO [ReportView] ([name], [description], [label], [ownerID], [createdByID], [lastModifiedByID], [objectID], [criteriaID], [reportTypeID],
        [category], [isPublic], [orderByFieldID], [orderByArrangement], [orderByField2ID], [orderByArrangement2], [aggregateNestFieldID])
    SELECT @name, @description, @label, @userID, @userID, @userID, [objectID], [criteriaID], [reportTypeID],
        [category], [isPublic], [orderByFieldID], [orderByArrangement], [orderByField2ID], [orderByArrangement2], [aggregateNestFieldID]
    FROM [ReportView] WHERE [ID] = @reportviewID;
    SET @newID = SCOPE_IDENTITY();
    INSERT INTO [ReportViewFieldAssignment] ([name], [description], [createdByID], [lastModifiedByID], [reportviewID], [fieldID], [order],
        [aggregateFunctionID], [aggregateFunction], [alias], [showInnerChart])
    SELECT [name], [description], @userID, @userID, @newID, [fieldID], [order], [aggregateFunctionID], [aggregateFunction], [alias], [showInnerChart]
    FROM [ReportViewFieldAssignment] WHERE [reportviewID] = @reportviewID;
    INSERT INTO [ReportViewChart] ([name], [description], [label], [ownerID], [createdByID], [lastModifiedByID], [reportviewID], [chartTypeID], [order])
    SELECT [name], [description], [label], @userID, @userID, @userID, @newID, [chartTypeID], [order]
    FROM [ReportViewChart] WHERE [reportviewID] = @reportviewID;
    INSERT INTO [ReportViewChartFieldAssignment] ([createdByID], [lastModifiedByID], [reportviewchartID], [reportviewfieldassignmentID], [order])
    SELECT @userID, @userID, nc.[ID], nf.[ID], cf.[order]
    FROM [ReportViewChartFieldAssignment] cf
        INNER JOIN [ReportViewChart] oc ON oc.[ID] = cf.[reportviewchartID] AND oc.[reportviewID] = @reportviewID
        INNER JOIN [ReportViewChart] nc ON nc.[reportviewID] = @newID AND ISNULL(nc.[name], '') = ISNULL(oc.[name], '') AND ISNULL(nc.[order], 0) = ISNULL(oc.[order], 0)
        INNER JOIN [ReportViewFieldAssignment] of1 ON of1.[ID] = cf.[reportviewfieldassignmentID]
        INNER JOIN [ReportViewFieldAssignment] nf ON nf.[reportviewID] = @newID AND nf.[fieldID] = of1.[fieldID] AND ISNULL(nf.[order], 0) = ISNULL(of1.[order], 0);
    SELECT ISNULL(@newID, 0);
END
GO

CREATE PROCEDURE [spDeleteReportView] @reportviewID int, @userID int AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @found int;
    SET @found = (SELECT COUNT(*) FROM [ReportView] WHERE [ID] = @reportviewID);
    DELETE FROM [ReportViewChartFieldAssignment] WHERE [reportviewchartID] IN (SELECT [ID] FROM [ReportViewChart] WHERE [reportviewID] = @reportviewID);
    DELETE FROM [ReportViewChart] WHERE [reportviewID] = @reportviewID;
    DELETE FROM [ReportViewFieldAssignment] WHERE [reportviewID] = @reportviewID;
    DELETE FROM [ReportViewAccess] WHERE [reportviewID] = @reportviewID;
    DELETE FROM [Report] WHERE [reportviewID] = @reportviewID;
    DELETE FROM [ReportView] WHERE [ID] = @reportviewID;
    SELECT @found;
END
GO

-- Removes the language's translations that hold no text; returns 1 when the language exists.
CREATE PROCEDURE [spCleanUpLanguageTranslation] @LanguageID int, @UserID int AS
BEGIN
    SET NOCOUNT ON;
    DELETE FROM [Translation] WHERE [languageID] = @LanguageID AND ISNULL([label], '') = '' AND ISNULL([pluralLabel], '') = '';
    DELETE FROM [Translation] WHERE [languageID] = @LanguageID AND [objectID] NOT IN (SELECT [ID] FROM [Object]);
    SELECT COUNT(*) FROM [Language] WHERE [ID] = @LanguageID;
END
GO

-- Up to @SuppliedMaxReturn records of one object with their labels and the translation into the
-- language; @SuppliedFilterTranslated 'Translated' or 'Untranslated' keeps only those, else all.
CREATE PROCEDURE [spGetObjectTranslatableLabel] @SuppliedLanguageID int, @SuppliedObjectID nvarchar(50), @SuppliedMaxReturn int,
    @SuppliedFilterRecordLabelKeyword nvarchar(255) = '', @SuppliedFilterTranslated nvarchar(50) = '' AS
BEGIN
    SET NOCOUNT ON;
    SELECT TOP (@SuppliedMaxReturn) r.[RecordID], r.[ObjectID], r.[Name], r.[Label], r.[PluralLabel],
        t.[ID] AS [TranslationID], t.[label] AS [TranslatedLabel], t.[pluralLabel] AS [TranslatedPluralLabel]
    FROM [vwTranslatableRecord] r
        LEFT JOIN [Translation] t ON t.[objectID] = r.[ObjectID] AND t.[recordID] = r.[RecordID] AND t.[languageID] = @SuppliedLanguageID
    WHERE r.[ObjectID] = CAST(@SuppliedObjectID AS int)
        AND (ISNULL(@SuppliedFilterRecordLabelKeyword, '') = '' OR r.[Label] LIKE CONCAT('%', @SuppliedFilterRecordLabelKeyword, '%'))
        AND (ISNULL(@SuppliedFilterTranslated, '') NOT IN ('Translated', 'Untranslated')
            OR (@SuppliedFilterTranslated = 'Translated' AND t.[ID] IS NOT NULL)
            OR (@SuppliedFilterTranslated = 'Untranslated' AND t.[ID] IS NULL))
    ORDER BY r.[Label], r.[RecordID];
END
GO

-- Every translatable record with its translation into the language, if any.
CREATE PROCEDURE [spGetTranslatableLabel] @SuppliedLanguageID int AS
BEGIN
    SET NOCOUNT ON;
    SELECT r.[RecordID], r.[ObjectID], o.[name] AS [Object__Name], r.[Name], r.[Label], r.[PluralLabel],
        t.[ID] AS [TranslationID], t.[label] AS [TranslatedLabel], t.[pluralLabel] AS [TranslatedPluralLabel]
    FROM [vwTranslatableRecord] r
        INNER JOIN [Object] o ON o.[ID] = r.[ObjectID]
        LEFT JOIN [Translation] t ON t.[objectID] = r.[ObjectID] AND t.[recordID] = r.[RecordID] AND t.[languageID] = @SuppliedLanguageID
    ORDER BY o.[name], r.[Label], r.[RecordID];
END
GO

-- Works the SystemJobRecordAccess queue (all waiting rows, or with @ProcessImmediatelyOnly = 1 only
-- those queued to be processed at once): the owner's groups of each queued record, and the records
-- that each matching ObjectAccessSetup's criteria share with its group, become RecordAccess rows.
CREATE PROCEDURE [spProcessSystemJobRecordAccess] @ProcessImmediatelyOnly bit = 0 AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @job TABLE ([ID] int);
    DECLARE @sql nvarchar(max);
    INSERT INTO @job ([ID]) SELECT [ID] FROM [SystemJobRecordAccess] WHERE [isProcessed] = 0 AND ([processImmediately] = 1 OR @ProcessImmediatelyOnly = 0);

    DELETE FROM [RecordAccess] WHERE ([name] = 'Owner' OR [objectAccessSetupID] IS NOT NULL) AND EXISTS (SELECT j.[ID] FROM [SystemJobRecordAccess] j
        WHERE j.[ID] IN (SELECT [ID] FROM @job) AND j.[objectID] = [RecordAccess].[objectID] AND j.[objectAccessSetupID] IS NULL
        AND (j.[recordID] = [RecordAccess].[recordID] OR j.[recordID] IS NULL));
    DELETE FROM [RecordAccess] WHERE [objectAccessSetupID] IN (SELECT j.[objectAccessSetupID] FROM [SystemJobRecordAccess] j WHERE j.[ID] IN (SELECT [ID] FROM @job));

    INSERT INTO [RecordAccess] ([name], [createdByID], [lastModifiedByID], [objectID], [recordID], [groupID], [isWriteAllowed])
    SELECT DISTINCT 'Owner', j.[createdByID], j.[createdByID], r.[ObjectID], r.[RecordID], g.[GroupID], 1
    FROM [SystemJobRecordAccess] j
        INNER JOIN [vwRecordOwner] r ON r.[ObjectID] = j.[objectID] AND (r.[RecordID] = j.[recordID] OR j.[recordID] IS NULL)
        INNER JOIN (SELECT u.[ID] AS [UserID], u.[associatedGroupID] AS [GroupID] FROM [User] u
            UNION SELECT u.[ID], ro.[associatedGroupID] FROM [User] u INNER JOIN [UserRole] ro ON ro.[ID] = u.[userroleID]) g ON g.[UserID] = r.[OwnerID]
    WHERE j.[ID] IN (SELECT [ID] FROM @job) AND j.[objectAccessSetupID] IS NULL AND g.[GroupID] IS NOT NULL;

    SET @sql = (SELECT STRING_AGG(CONCAT(s.[criteriaSQLParams],
        ' INSERT INTO [RecordAccess] ([name], [objectID], [recordID], [groupID], [isWriteAllowed], [objectAccessSetupID]) SELECT ''Rule'', ',
        s.[objectID], ', x.[ID], ', s.[shareToGroupID], ', ', CAST(s.[isWriteAllowed] AS int), ', ', s.[ID],
        ' FROM [vw', o.[name], '] x WHERE (', s.[criteriaSQLString], ')',
        CASE WHEN j.[recordID] IS NULL THEN '' ELSE CONCAT(' AND x.[ID] = ', j.[recordID]) END, ';'), ' ')
        FROM [SystemJobRecordAccess] j
            INNER JOIN [ObjectAccessSetup] s ON s.[objectID] = j.[objectID] AND s.[isActive] = 1 AND (j.[objectAccessSetupID] IS NULL OR j.[objectAccessSetupID] = s.[ID])
            INNER JOIN [Object] o ON o.[ID] = s.[objectID]
        WHERE j.[ID] IN (SELECT [ID] FROM @job) AND s.[shareToGroupID] IS NOT NULL AND ISNULL(s.[criteriaSQLString], '') <> '');
    EXEC (@sql);

    UPDATE [SystemJobRecordAccess] SET [isProcessed] = 1, [lastModifiedDate] = GETUTCDATE() WHERE [ID] IN (SELECT [ID] FROM @job);
END
GO

CREATE TRIGGER [trSystemJobRecordAccess] ON [SystemJobRecordAccess] AFTER INSERT AS
BEGIN
    SET NOCOUNT ON;
    EXEC [spProcessSystemJobRecordAccess] @ProcessImmediatelyOnly = 1;
END
GO

-- Seed data: the reference lists, the configuration, the administrator and the metadata
-- (Object and Field rows) that drives the generic code.
SET IDENTITY_INSERT [FieldType] ON;
INSERT INTO [FieldType] ([ID], [name], [label]) VALUES
    (1, 'Text', 'Text'), (2, 'TextLong', 'Long Text'), (3, 'TextRich', 'Rich Text'), (4, 'Number', 'Number'), (5, 'Currency', 'Currency'),
    (6, 'Percent', 'Percent'), (7, 'Date', 'Date'), (8, 'DateTime', 'Date/Time'), (9, 'Boolean', 'Checkbox'), (10, 'BooleanName', 'Checkbox Name'),
    (11, 'Email', 'E-mail'), (12, 'LookupName', 'Lookup Name'), (13, 'Lookup', 'Lookup'), (14, 'Phone', 'Phone'), (15, 'Password', 'Password'),
    (16, 'EncryptedText', 'Encrypted Text'), (17, 'Selectlist', 'Picklist'), (18, 'MultiSelectlist', 'Multi-select Picklist'),
    (19, 'ComboBox', 'Combo Box'), (20, 'Bit', 'Bit');
SET IDENTITY_INSERT [FieldType] OFF;

SET IDENTITY_INSERT [ObjectType] ON;
INSERT INTO [ObjectType] ([ID], [name], [label]) VALUES (1, 'Standard', 'Standard'), (2, 'Report', 'Report'), (3, 'Core', 'Core');
SET IDENTITY_INSERT [ObjectType] OFF;

SET IDENTITY_INSERT [ReportType] ON;
INSERT INTO [ReportType] ([ID], [name], [label], [order]) VALUES (1, 'Detail', 'Detail', 1), (2, 'Summary', 'Summary', 2), (3, 'Matrix', 'Matrix', 3);
SET IDENTITY_INSERT [ReportType] OFF;

SET IDENTITY_INSERT [ChartType] ON;
INSERT INTO [ChartType] ([ID], [name], [label], [order], [settingName]) VALUES
    (1, 'PieChart', 'Pie', 1, 'pie'), (2, 'LineChart', 'Line', 2, 'line'), (3, 'ColumnChart', 'Column', 3, 'column'),
    (4, 'AreaChart', 'Area', 4, 'area'), (5, 'BarChart', 'Bar', 5, 'bar');
SET IDENTITY_INSERT [ChartType] OFF;

INSERT INTO [AggregateFunction] ([name], [label], [fieldTypeID]) VALUES
    ('Sum', 'Sum', 4), ('Avg', 'Average', 4), ('Min', 'Smallest', 4), ('Max', 'Largest', 4), ('Count', 'Count', 4);

-- Criteria operators: {#fFieldName#} stands for the field, {#FieldValue#} for the value parameter(s).
INSERT INTO [CriteriaOperator] ([name], [label], [order], [logic]) VALUES
    ('equals', 'equals', 1, '{#fFieldName#}={#FieldValue#}'),
    ('not equal to', 'not equal to', 2, '{#fFieldName#}<>{#FieldValue#}'),
    ('less than', 'less than', 3, '{#fFieldName#}<{#FieldValue#}'),
    ('greater than', 'greater than', 4, '{#fFieldName#}>{#FieldValue#}'),
    ('less or equal', 'less or equal', 5, '{#fFieldName#}<={#FieldValue#}'),
    ('greater or equal', 'greater or equal', 6, '{#fFieldName#}>={#FieldValue#}'),
    ('contains', 'contains', 7, '{#fFieldName#} Like CONCAT(''%'',{#FieldValue#},''%'')'),
    ('does not contain', 'does not contain', 8, '{#fFieldName#} Not Like CONCAT(''%'',{#FieldValue#},''%'')'),
    ('starts with', 'starts with', 9, '{#fFieldName#} Like CONCAT({#FieldValue#},''%'')'),
    ('is in', 'is in', 10, '{#fFieldName#} In ({#FieldValue#})'),
    ('is not in', 'is not in', 11, '{#fFieldName#} Not In ({#FieldValue#})');

SET IDENTITY_INSERT [Permission] ON;
INSERT INTO [Permission] ([ID], [name], [label]) VALUES
    (1, 'FullControl', 'Full Control'), (2, 'ManageUser', 'Manage Users'), (3, 'ManageCallCenter', 'Manage Call Centers'),
    (4, 'ManageListView', 'Manage List Views'), (5, 'ManageReport', 'Manage Reports');
SET IDENTITY_INSERT [Permission] OFF;

SET IDENTITY_INSERT [Language] ON;
INSERT INTO [Language] ([ID], [name], [label], [code]) VALUES (1, 'English', 'English', 'en');
SET IDENTITY_INSERT [Language] OFF;

SET IDENTITY_INSERT [Locale] ON;
INSERT INTO [Locale] ([ID], [name], [label], [dateFormat], [timeFormat], [cultureName]) VALUES (1, 'en-US', 'English (United States)', 'M/d/yyyy', 'h:mm tt', 'en-US');
SET IDENTITY_INSERT [Locale] OFF;

SET IDENTITY_INSERT [TimeZone] ON;
INSERT INTO [TimeZone] ([ID], [name], [label], [offset], [serverTimezoneID]) VALUES (1, 'UTC', 'Coordinated Universal Time', 0, 'UTC');
SET IDENTITY_INSERT [TimeZone] OFF;

SET IDENTITY_INSERT [UserType] ON;
INSERT INTO [UserType] ([ID], [name], [label], [ownerID], [createdByID], [lastModifiedByID]) VALUES (1, 'Administrator', 'Administrator', 1, 1, 1);
SET IDENTITY_INSERT [UserType] OFF;

SET IDENTITY_INSERT [Group] ON;
INSERT INTO [Group] ([ID], [name], [type], [ownerID], [createdByID], [lastModifiedByID]) VALUES (1, 'admin', 'User', 1, 1, 1);
SET IDENTITY_INSERT [Group] OFF;

-- The administrator has no password until one is set through Users.UpdateLoginPassword.
SET IDENTITY_INSERT [User] ON;
INSERT INTO [User] ([ID], [firstname], [lastname], [username], [email], [usertypeID], [associatedGroupID], [languageID], [localeID], [timeZoneID],
    [isLocked], [ownerID], [createdByID], [lastModifiedByID]) VALUES (1, 'System', 'Administrator', 'admin', 'admin@localhost', 1, 1, 1, 1, 1, 0, 1, 1, 1);
SET IDENTITY_INSERT [User] OFF;

INSERT INTO [PermissionGrant] ([usertypeID], [permissionID], [createdByID], [lastModifiedByID]) VALUES (1, 1, 1, 1);

-- The SMTP settings point at this machine: the SMTP server of the README listens on localhost:2525.
SET IDENTITY_INSERT [Core] ON;
INSERT INTO [Core] ([ID], [name], [label], [version], [coreVersion], [secureKey], [isEmailNotificationEnabled], [currencyIsoCode], [guestUserID], [administratorID],
    [sqlTimeOut], [listviewTimeOut], [reportviewTimeOut], [startURL], [startPage], [smtpServer], [smtpServerPort], [smtpServerUseSSL], [smtpClientUsername],
    [smtpClientPassword], [smtpEmailServiceName], [smtpEmailServiceRoutingEmailLocal], [smtpEmailServiceRoutingEmailDomain], [criteriaFilterMaximumGroup],
    [filterMaximumItem], [reportViewMaximumCell], [reportViewMaximumExportRecord], [reportViewInnerChartWidth], [translationMaximumImportRecord],
    [loginMaximumRetry], [sendEmailMaxIdleTime], [sendEmailConnectionLimit], [sendEmailMaximumRetry], [displayTime], [timezoneID], [languageID], [localeID],
    [ownerID], [createdByID], [lastModifiedByID])
VALUES (1, 'Core', 'Core', '1.0', '1.0', 'dLci13DQXFUmw+RWDlwJTYPumJzF5krk+WdCwoYYRuk=', 1, 'USD', 1, 1,
    1200, 1200, 1200, 'http://localhost/', 'default.aspx', 'localhost', '2525', 0, '',
    '', 'Core', 'noreply', 'localhost', 5,
    10, 10000, 10000, 400, 1000,
    3, 100, 2, 1, 1, 1, 1, 1,
    1, 1, 1);
SET IDENTITY_INSERT [Core] OFF;

-- E-mail template 1 tells the administrator of an application error.
SET IDENTITY_INSERT [EmailTemplate] ON;
INSERT INTO [EmailTemplate] ([ID], [name], [subject], [body], [isHTMLBody], [isSystem], [ownerID], [createdByID], [lastModifiedByID]) VALUES
    (1, 'Error', 'Application error: {#Error.description#}', 'An application error was logged on {#NOW#}.<br/>{#Error.description#}<br/>{#Error.innerException#}<br/>{#Error.url#}', 1, 1, 1, 1, 1);
SET IDENTITY_INSERT [EmailTemplate] OFF;

INSERT INTO [Label] ([name], [label], [isSystem]) VALUES
    ('Core__Message__IsRequired', '{#PARAM01#} is required.', 1),
    ('Core__Message__MustBeUnique', '{#PARAM01#} must be unique.', 1),
    ('Core__Message__IsNotAValidDate', '{#PARAM01#} is not a valid date.', 1),
    ('Core__Message__IsNotAValidDateTime', '{#PARAM01#} is not a valid date and time.', 1),
    ('Core__Message__IsNotAValidEmail', '{#PARAM01#} is not a valid e-mail address.', 1),
    ('Core__Message__InvalidNumericInput', 'The value is not a valid number.', 1),
    ('Core__Message__InvalidDateInput', 'The value is not a valid date.', 1);

-- One Object row for every table: Name = table name = view suffix.
INSERT INTO [Object] ([name], [label], [pluralLabel], [coreID], [objectTypeID], [isSetup], [isPublic], [isTranslatable], [isProcessSetupable],
    [isValidationSetupable], [ownerID], [createdByID], [lastModifiedByID]) VALUES
    ('AgentType', 'AgentType', 'AgentTypes', 1, 1, 1, 1, 1, 1, 1, 1, 1, 1),
    ('Announcement', 'Announcement', 'Announcements', 1, 1, 0, 0, 0, 1, 1, 1, 1, 1),
    ('AnnouncementAccess', 'AnnouncementAccess', 'AnnouncementAccesses', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('APIJob', 'APIJob', 'APIJobs', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('APIJobSetup', 'APIJobSetup', 'APIJobSetups', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('APIJobType', 'APIJobType', 'APIJobTypes', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('App', 'App', 'Apps', 1, 3, 1, 1, 1, 0, 0, 1, 1, 1),
    ('AppGrant', 'AppGrant', 'AppGrants', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('Area', 'Area', 'Areas', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('Attachment', 'Attachment', 'Attachments', 1, 1, 0, 0, 0, 1, 1, 1, 1, 1),
    ('Button', 'Button', 'Buttons', 1, 3, 1, 1, 1, 0, 0, 1, 1, 1),
    ('CallCenter', 'CallCenter', 'CallCenters', 1, 1, 0, 0, 1, 1, 1, 1, 1, 1),
    ('Component', 'Component', 'Components', 1, 3, 1, 1, 1, 0, 0, 1, 1, 1),
    ('CallCenterAccess', 'CallCenterAccess', 'CallCenterAccesses', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('CallCenterProductAssignment', 'CallCenterProductAssignment', 'CallCenterProductAssignments', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('ChartType', 'ChartType', 'ChartTypes', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('Core', 'Core', 'Cores', 1, 3, 1, 1, 1, 0, 0, 1, 1, 1),
    ('Criteria', 'Criteria', 'Criterias', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('CriteriaFilterAssignment', 'CriteriaFilterAssignment', 'CriteriaFilterAssignments', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('CriteriaFilterGroup', 'CriteriaFilterGroup', 'CriteriaFilterGroups', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('CriteriaOperator', 'CriteriaOperator', 'CriteriaOperators', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('DaylightSavingTime', 'DaylightSavingTime', 'DaylightSavingTimes', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('DetailView', 'DetailView', 'DetailViews', 1, 3, 1, 1, 1, 0, 0, 1, 1, 1),
    ('DetailViewButtonAssignment', 'DetailViewButtonAssignment', 'DetailViewButtonAssignments', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('DetailViewFieldAssignment', 'DetailViewFieldAssignment', 'DetailViewFieldAssignments', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('DetailViewListAssignment', 'DetailViewListAssignment', 'DetailViewListAssignments', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('DetailViewListButtonAssignment', 'DetailViewListButtonAssignment', 'DetailViewListButtonAssignments', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('DetailViewSection', 'DetailViewSection', 'DetailViewSections', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('EmailMessage', 'EmailMessage', 'EmailMessages', 1, 1, 0, 0, 0, 1, 1, 1, 1, 1),
    ('EmailNotification', 'EmailNotification', 'EmailNotifications', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('EmailNotificationRecipientAssignment', 'EmailNotificationRecipientAssignment', 'EmailNotificationRecipientAssignments', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('EmailServiceAddress', 'EmailServiceAddress', 'EmailServiceAddresses', 1, 1, 1, 1, 0, 1, 1, 1, 1, 1),
    ('EmailTemplate', 'EmailTemplate', 'EmailTemplates', 1, 1, 1, 1, 0, 1, 1, 1, 1, 1),
    ('Error', 'Error', 'Errors', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('Field', 'Field', 'Fields', 1, 3, 1, 1, 1, 0, 0, 1, 1, 1),
    ('FieldHistory', 'FieldHistory', 'FieldHistories', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('FieldType', 'FieldType', 'FieldTypes', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('FieldUpdate', 'FieldUpdate', 'FieldUpdates', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('FieldValue', 'FieldValue', 'FieldValues', 1, 3, 1, 1, 1, 0, 0, 1, 1, 1),
    ('Group', 'Group', 'Groups', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('GroupMember', 'GroupMember', 'GroupMembers', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('HelpArticlePublication', 'HelpArticlePublication', 'HelpArticlePublications', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('HelpArticlePublicationCategory', 'HelpArticlePublicationCategory', 'HelpArticlePublicationCategories', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('HelpArticlePublicationView', 'HelpArticlePublicationView', 'HelpArticlePublicationViews', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('Label', 'Label', 'Labels', 1, 3, 1, 1, 1, 0, 0, 1, 1, 1),
    ('Language', 'Language', 'Languages', 1, 3, 1, 1, 1, 0, 0, 1, 1, 1),
    ('ListView', 'ListView', 'ListViews', 1, 3, 1, 1, 1, 0, 0, 1, 1, 1),
    ('ListViewAccess', 'ListViewAccess', 'ListViewAccesses', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('ListViewFieldAssignment', 'ListViewFieldAssignment', 'ListViewFieldAssignments', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('ListViewRecordCountUsage', 'ListViewRecordCountUsage', 'ListViewRecordCountUsages', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('Locale', 'Locale', 'Locales', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('LoginHistory', 'LoginHistory', 'LoginHistories', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('Object', 'Object', 'Objects', 1, 3, 1, 1, 1, 0, 0, 1, 1, 1),
    ('ObjectAccessSetup', 'ObjectAccessSetup', 'ObjectAccessSetups', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('ObjectGrant', 'ObjectGrant', 'ObjectGrants', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('ObjectType', 'ObjectType', 'ObjectTypes', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('Organization', 'Organization', 'Organizations', 1, 1, 0, 0, 0, 1, 1, 1, 1, 1),
    ('PageOverride', 'PageOverride', 'PageOverrides', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('Permission', 'Permission', 'Permissions', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('PermissionGrant', 'PermissionGrant', 'PermissionGrants', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('Post', 'Post', 'Posts', 1, 1, 0, 0, 0, 1, 1, 1, 1, 1),
    ('PostAccess', 'PostAccess', 'PostAccesses', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('Process', 'Process', 'Processes', 1, 3, 1, 1, 1, 0, 0, 1, 1, 1),
    ('ProcessAPIJobSetupAssignment', 'ProcessAPIJobSetupAssignment', 'ProcessAPIJobSetupAssignments', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('ProcessEmailNotificationAssignment', 'ProcessEmailNotificationAssignment', 'ProcessEmailNotificationAssignments', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('ProcessFieldUpdateAssignment', 'ProcessFieldUpdateAssignment', 'ProcessFieldUpdateAssignments', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('RecordAccess', 'RecordAccess', 'RecordAccesses', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('RecordType', 'RecordType', 'RecordTypes', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('Report', 'Report', 'Reports', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('ReportType', 'ReportType', 'ReportTypes', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('ReportView', 'ReportView', 'ReportViews', 1, 3, 1, 1, 1, 0, 0, 1, 1, 1),
    ('ReportViewAccess', 'ReportViewAccess', 'ReportViewAccesses', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('ReportViewChart', 'ReportViewChart', 'ReportViewCharts', 1, 3, 1, 1, 1, 0, 0, 1, 1, 1),
    ('ReportViewChartFieldAssignment', 'ReportViewChartFieldAssignment', 'ReportViewChartFieldAssignments', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('ReportViewFieldAssignment', 'ReportViewFieldAssignment', 'ReportViewFieldAssignments', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('SystemJobRecordAccess', 'SystemJobRecordAccess', 'SystemJobRecordAccesses', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('Tab', 'Tab', 'Tabs', 1, 3, 1, 1, 1, 0, 0, 1, 1, 1),
    ('TabGrant', 'TabGrant', 'TabGrants', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('Task', 'Task', 'Tasks', 1, 1, 0, 0, 0, 1, 1, 1, 1, 1),
    ('TimeZone', 'TimeZone', 'TimeZones', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('Transaction', 'Transaction', 'Transactions', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('TransactionAPIJobSetupJobAssignment', 'TransactionAPIJobSetupJobAssignment', 'TransactionAPIJobSetupJobAssignments', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('TransactionEmailNotificationJobAssignment', 'TransactionEmailNotificationJobAssignment', 'TransactionEmailNotificationJobAssignments', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('TransactionFieldUpdateJobAssignment', 'TransactionFieldUpdateJobAssignment', 'TransactionFieldUpdateJobAssignments', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('Translation', 'Translation', 'Translations', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('User', 'User', 'Users', 1, 1, 1, 1, 0, 1, 1, 1, 1, 1),
    ('UserRole', 'UserRole', 'UserRoles', 1, 3, 1, 1, 1, 0, 0, 1, 1, 1),
    ('UserToken', 'UserToken', 'UserTokens', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1),
    ('UserType', 'UserType', 'UserTypes', 1, 3, 1, 1, 1, 0, 0, 1, 1, 1),
    ('Validation', 'Validation', 'Validations', 1, 3, 1, 1, 1, 0, 0, 1, 1, 1),
    ('AggregateFunction', 'AggregateFunction', 'AggregateFunctions', 1, 3, 1, 1, 0, 0, 0, 1, 1, 1);

-- One Field row for every column of each object's table.
INSERT INTO [Field] ([name], [label], [objectID], [fieldTypeID], [order], [fieldSize], [isRequired], [isEditable], [isSelectable], [isFilterable],
    [isAggregateable], [isExternalID], [isUniqueEnforced], [ownerID], [createdByID], [lastModifiedByID])
SELECT c.[COLUMN_NAME], c.[COLUMN_NAME], o.[ID],
    CASE WHEN c.[COLUMN_NAME] = 'ID' THEN 4
        WHEN c.[DATA_TYPE] = 'bit' THEN 9
        WHEN c.[DATA_TYPE] = 'datetime' THEN 8
        WHEN c.[DATA_TYPE] = 'int' AND c.[COLUMN_NAME] LIKE '%ID' THEN 13
        WHEN c.[DATA_TYPE] IN ('int', 'float', 'decimal') THEN 4
        WHEN c.[CHARACTER_MAXIMUM_LENGTH] = -1 THEN 2
        ELSE 1 END,
    c.[ORDINAL_POSITION], CASE WHEN c.[CHARACTER_MAXIMUM_LENGTH] > 0 THEN c.[CHARACTER_MAXIMUM_LENGTH] ELSE NULL END, 0,
    CASE WHEN c.[COLUMN_NAME] IN ('ID', 'guID', 'createdByID', 'lastModifiedByID', 'createdDate', 'lastModifiedDate') THEN 0 ELSE 1 END, 1, 1,
    CASE WHEN c.[DATA_TYPE] IN ('int', 'float', 'decimal') AND c.[COLUMN_NAME] NOT LIKE '%ID' THEN 1 ELSE 0 END, 0, 0, 1, 1, 1
FROM INFORMATION_SCHEMA.COLUMNS c INNER JOIN [Object] o ON o.[name] = c.[TABLE_NAME];

-- A LookupName field X__Name beside each lookup field XID whose view shows the looked-up name.
INSERT INTO [Field] ([name], [label], [objectID], [fieldTypeID], [order], [isRequired], [isEditable], [isSelectable], [isFilterable],
    [isAggregateable], [isExternalID], [isUniqueEnforced], [ownerID], [createdByID], [lastModifiedByID])
SELECT c.[COLUMN_NAME], c.[COLUMN_NAME], o.[ID], 12, 1000 + c.[ORDINAL_POSITION], 0, f.[isEditable], 1, 1, 0, 0, 0, 1, 1, 1
FROM INFORMATION_SCHEMA.COLUMNS c
    INNER JOIN [Object] o ON CONCAT('vw', o.[name]) = c.[TABLE_NAME]
    INNER JOIN [Field] f ON f.[objectID] = o.[ID] AND f.[name] = REPLACE(c.[COLUMN_NAME], '__Name', 'ID')
WHERE c.[COLUMN_NAME] LIKE '%[_][_]Name' AND c.[COLUMN_NAME] NOT LIKE '%[_][_]%[_][_]%';

-- Lookups of users point at the User object's key field.
UPDATE [Field] SET [parentID] = (SELECT f.[ID] FROM [Field] f INNER JOIN [Object] o ON o.[ID] = f.[objectID] WHERE o.[name] = 'User' AND f.[name] = 'ID')
WHERE [name] IN ('ownerID', 'owner__Name', 'createdByID', 'createdBy__Name', 'lastModifiedByID', 'lastModifiedBy__Name', 'userID', 'user__Name', 'managerID', 'manager__Name');
UPDATE [Field] SET [fieldTypeID] = 11 WHERE [name] = 'email';
UPDATE [Field] SET [fieldTypeID] = 15 WHERE [name] = 'password';
UPDATE [Field] SET [fieldTypeID] = 3 WHERE [name] = 'body' AND [objectID] IN (SELECT [ID] FROM [Object] WHERE [name] IN ('EmailTemplate', 'EmailMessage'));
UPDATE [Field] SET [fieldTypeID] = 17 WHERE [name] = 'category' OR ([name] IN ('status', 'priority', 'type') AND [objectID] IN (SELECT [ID] FROM [Object] WHERE [name] = 'Task'));
UPDATE [Field] SET [isEditable] = 0 WHERE [name] = 'name' AND [objectID] IN (SELECT [ID] FROM [Object] WHERE [name] = 'User');
UPDATE [Field] SET [isRequired] = 1, [isUniqueEnforced] = 1 WHERE [name] = 'username' AND [objectID] IN (SELECT [ID] FROM [Object] WHERE [name] = 'User');
UPDATE [Field] SET [isExternalID] = 1 WHERE [name] = 'code' AND [objectID] IN (SELECT [ID] FROM [Object] WHERE [name] IN ('Organization', 'CallCenter'));

-- The administrator's user type may do everything with every object.
INSERT INTO [ObjectGrant] ([usertypeID], [objectID], [create], [read], [update], [delete], [createdByID], [lastModifiedByID])
SELECT 1, [ID], 1, 1, 1, 1, 1, 1 FROM [Object];

-- Seeded rows are owned, created and last modified by the administrator, as the library's own inserts would give them.
UPDATE [FieldType] SET [ownerID] = 1, [createdByID] = 1, [lastModifiedByID] = 1;
UPDATE [ObjectType] SET [ownerID] = 1, [createdByID] = 1, [lastModifiedByID] = 1;
UPDATE [ReportType] SET [ownerID] = 1, [createdByID] = 1, [lastModifiedByID] = 1;
UPDATE [ChartType] SET [ownerID] = 1, [createdByID] = 1, [lastModifiedByID] = 1;
UPDATE [AggregateFunction] SET [ownerID] = 1, [createdByID] = 1, [lastModifiedByID] = 1;
UPDATE [CriteriaOperator] SET [ownerID] = 1, [createdByID] = 1, [lastModifiedByID] = 1;
UPDATE [Permission] SET [ownerID] = 1, [createdByID] = 1, [lastModifiedByID] = 1;
UPDATE [Language] SET [ownerID] = 1, [createdByID] = 1, [lastModifiedByID] = 1;
UPDATE [Locale] SET [ownerID] = 1, [createdByID] = 1, [lastModifiedByID] = 1;
UPDATE [TimeZone] SET [ownerID] = 1, [createdByID] = 1, [lastModifiedByID] = 1;
UPDATE [PermissionGrant] SET [ownerID] = 1, [createdByID] = 1, [lastModifiedByID] = 1;
UPDATE [Label] SET [ownerID] = 1, [createdByID] = 1, [lastModifiedByID] = 1;
UPDATE [ObjectGrant] SET [ownerID] = 1, [createdByID] = 1, [lastModifiedByID] = 1;
GO
