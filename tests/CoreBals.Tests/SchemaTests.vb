Imports Core.Bals
Imports Xunit

' Issue 4: the database built from database/ loads the library's configuration and administrator.
Public Class SchemaTests

    Private Shared ReadOnly cs As String = TestServer.ConnectionString("Schema")

    <Fact>
    Public Sub ConfigurationAndAdministratorLoad()
        Dim config As New Core.Bals.Core(1, cs, 1)
        Assert.Equal("Core", config.Name)
        Dim admin As New User(1, cs, 1)
        Assert.Equal(1, admin.ID)
        Assert.True(admin.HasPermission(Core.Enums.Permissions.FullControl))
        Assert.True(New Objects(cs, 1).GetObjects().Rows.Count > 80)
    End Sub

End Class
