Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.Linq
Imports System.Web
Imports Core.Enums
Imports Core.Libraries
Partial Public Class Objects
  Inherits BaseBal

  ''' <summary>
  ''' Batch size counted in records, not statements: each record may add one insert per changed
  ''' field, so a batch can hold more than 200 statements.
  ''' </summary>
  Private Const ITEMSPERBATCH As Integer = 200

  ''' <summary>
  ''' Returns failure with the exception text as soon as one batch fails, otherwise success with
  ''' the scalar from the last batch run; errors while building statements are only logged, and
  ''' any batches built before the error still run.
  ''' </summary>
  Public Function InsertObjectRecordFieldHistories(ByVal recordfieldvalues As List(Of Objects.RecordFieldValue), ByVal oldrecordobjectdata As List(Of Objects.RecordObjectData)) As Libraries.ReturnItem
    ' Maps each RecordID to the value of its "ID" field, keeping the first non-Nothing one;
    ' values of records with no such entry are skipped by the grouping below, so they get no
    ' history.
    Dim recordidhash As New Hashtable
    For Each r As Objects.RecordFieldValue In recordfieldvalues
      If r.RecordField.Name.Equals("ID", StringComparison.OrdinalIgnoreCase) Then
        If Not r.Value Is Nothing And Not recordidhash.ContainsKey(r.RecordID) Then
          recordidhash.Add(r.RecordID, r.Value)
        End If
      End If
    Next

    ' Two-level grouping: field object ID, then record ID, then the list of that record's field
    ' values.
    Dim recordfieldvalueshash As New Hashtable

    'populate the recordfieldvalue hash table where objectid is the prime key
    'that way we can do one insert per table being modified for the given datapoint

    For Each r As Objects.RecordFieldValue In recordfieldvalues
      If recordidhash.ContainsKey(r.RecordID) Then
        ' The record's ID value is converted to Integer here, so a non-numeric ID raises an
        ' exception outside the Try block.
        Dim recordid As Integer = recordidhash.Item(r.RecordID)
        If Not recordfieldvalueshash.ContainsKey(r.RecordField.ObjectID) Then
          recordfieldvalueshash.Add(r.RecordField.ObjectID, New Hashtable)
        End If
        If Not CType(recordfieldvalueshash.Item(r.RecordField.ObjectID), Hashtable).ContainsKey(recordid) Then
          CType(recordfieldvalueshash.Item(r.RecordField.ObjectID), Hashtable).Add(recordid, New List(Of Objects.RecordFieldValue))
        End If
        CType(CType(recordfieldvalueshash.Item(r.RecordField.ObjectID), Hashtable).Item(recordid), List(Of Objects.RecordFieldValue)).Add(r)
      End If
    Next

    Dim insertstatements As New Hashtable
    Dim parameters As New Hashtable
    Dim totalrowsimpacted As Integer = 0

    Try


      ' Each pass handles one object's records against that object's previous data.
      For Each o As Integer In recordfieldvalueshash.Keys

        ' Uses the previous data of the last entry whose ObjectID matches; with no match or no
        ' list, every field is treated as on a new record.
        Dim oldrecorddataobject As DataTable = Nothing
        If Not oldrecordobjectdata Is Nothing Then
          Dim oro As RecordObjectData
          For Each oro In oldrecordobjectdata
            If oro.ObjectID = o Then
              oldrecorddataobject = oro.RecordData
            End If
          Next
        End If

        Dim vObject As New [Object](o, _connectionString, _currentuserID)

        ' Counts fields across all records of this object and is not reset per record, so it and
        ' totalrowsimpacted together keep each parameter name unique.
        Dim columnposition As Integer = 0

        Dim recordids As Hashtable = recordfieldvalueshash(o)

        If Not recordids Is Nothing Then

          For Each id As Integer In recordids.Keys
            ' Computed before the increment below, so records 1 to 200 fall in batch 1 and
            ' record 201 (totalrowsimpacted = 200, 200 / 200 + 1 = 2) starts batch 2.
            Dim batchnumber As Integer = Math.Floor(totalrowsimpacted / ITEMSPERBATCH) + 1

            ' Only the first record of a batch creates its statement list and parameter table;
            ' later records add to them.
            If totalrowsimpacted Mod ITEMSPERBATCH = 0 Then
              insertstatements.Add(batchnumber, New List(Of String))
              parameters.Add(batchnumber, New Hashtable)
            End If

            Dim oldrecorddatadatarow As DataRow = Nothing

            If Not oldrecorddataobject Is Nothing Then
              ' Finds the record's previous row by ID; with no row, the record is compared as
              ' newly created.
              Dim rows() As DataRow = oldrecorddataobject.Select("ID=" & id)
              If rows.Length > 0 Then
                oldrecorddatadatarow = rows(0)
              End If
            End If

            totalrowsimpacted += 1
            Dim recordfield As Field = CType(recordids(id), List(Of Objects.RecordFieldValue))(0).RecordField
            Dim recordfieldvalues2 As List(Of RecordFieldValue) = CType(recordids(id), List(Of Objects.RecordFieldValue))

            ' Each field value becomes at most one insert statement plus its parameters.
            For Each r As RecordFieldValue In recordfieldvalues2
              columnposition += 1


              Dim columnsforinsert2 As New List(Of String)
              Dim columnvaluesforinsert2 As New List(Of String)

              ' A LookupName field such as "X__Name" is handled under "XID", so the previous
              ' value and the field lookup use the ID column, not the display name.
              Dim fieldname As String = r.RecordField.Name
              If r.RecordField.FieldTypeID = FieldTypes.LookupName Then
                fieldname = Replace(fieldname, "__Name", "ID")
              End If

              ' Key and audit columns are never written to history.
              If Not fieldname.Equals("ID", StringComparison.OrdinalIgnoreCase) And Not fieldname.Equals("LastModifiedByID", StringComparison.OrdinalIgnoreCase) And Not fieldname.Equals("LastModifiedDate", StringComparison.OrdinalIgnoreCase) And Not fieldname.Equals("CreatedByID", StringComparison.OrdinalIgnoreCase) And Not fieldname.Equals("CreatedDate", StringComparison.OrdinalIgnoreCase) Then

                Dim bvaluechanged As Boolean = False

                Dim oldvalue As Object = Nothing
                Dim newValue As Object = r.Value

                If Not oldrecorddatadatarow Is Nothing Then
                  ' Reading a column the previous row lacks throws, and the outer Catch then
                  ' logs the error.
                  oldvalue = oldrecorddatadatarow(fieldname)
                  ' Booleans become 0 or 1 so they compare equal to a new value given as 0 or 1;
                  ' a blank previous value stays DBNull.
                  If r.RecordField.FieldTypeID = FieldTypes.Boolean Then
                    If Len(Trim(oldrecorddatadatarow(fieldname).ToString())) > 0 Then
                      oldvalue = 0
                      If CBool(oldrecorddatadatarow(fieldname)) Then
                        oldvalue = 1
                      End If
                    End If
                  ElseIf r.RecordField.FieldTypeID = FieldTypes.Lookup Or r.RecordField.FieldTypeID = FieldTypes.LookupName Then
                    ' A blank previous lookup becomes 0, so an unchanged empty lookup submitted
                    ' as 0 does not count as a change.
                    If Len(Trim(oldrecorddatadatarow(fieldname).ToString())) = 0 Then
                      oldvalue = 0
                    End If
                  ElseIf r.RecordField.FieldTypeID = FieldTypes.Date Then
                    ' Nulls become 1900-01-01, and the trip through the short date string drops
                    ' the time, so 5 May 10:30 and 5 May 00:00 compare equal.
                    If IsDBNull(oldvalue) Then
                      oldvalue = New Date(1900, 1, 1)
                    End If
                    If IsDBNull(newValue) Then
                      newValue = New Date(1900, 1, 1)
                    End If
                    oldvalue = Date.Parse(oldvalue).ToShortDateString
                    oldvalue = New Date(CType(oldvalue, Date).Year, CType(oldvalue, Date).Month, CType(oldvalue, Date).Day)
                    newValue = Date.Parse(newValue).ToShortDateString
                    newValue = New Date(CType(newValue, Date).Year, CType(newValue, Date).Month, CType(newValue, Date).Day)
                  ElseIf r.RecordField.FieldTypeID = FieldTypes.DateTime Then
                    ' For date-times only nulls are replaced; the time part still takes part in
                    ' the comparison.
                    If IsDBNull(oldvalue) Then
                      oldvalue = New Date(1900, 1, 1)
                    End If
                    If IsDBNull(newValue) Then
                      newValue = New Date(1900, 1, 1)
                    End If
                  End If
                End If

                ' With no previous row, a value counts as changed when it is set: a date other
                ' than 1900-01-01, a lookup above zero, or non-blank text.
                If oldrecorddatadatarow Is Nothing Then
                  If r.RecordField.FieldTypeID = FieldTypes.Date Or r.RecordField.FieldTypeID = FieldTypes.DateTime Then
                    bvaluechanged = Not (newValue Is Nothing OrElse IsDBNull(newValue) OrElse newValue.Equals(New Date(1900, 1, 1)))
                  ElseIf r.RecordField.FieldTypeID = FieldTypes.Lookup Or r.RecordField.FieldTypeID = FieldTypes.LookupName Then
                    bvaluechanged = r.Value > 0
                  Else
                    bvaluechanged = Len(Trim(newValue.ToString())) > 0
                  End If
                Else
                  ' Values are compared as exact, case-sensitive text, so a previous 5 and a new
                  ' "5" are equal while "abc" and "ABC" are not.
                  bvaluechanged = String.Equals(newValue.ToString(), oldvalue.ToString()) = False
                End If

                If bvaluechanged Then
                  columnsforinsert2.Add("[NewValue]")
                  ' Parameter names carry record count and column position, e.g. _3_7 for the
                  ' third record and seventh field, so many statements share one command.
                  columnvaluesforinsert2.Add("@myparamvalue_newvalue_" & totalrowsimpacted & "_" & columnposition)
                  If r.RecordField.FieldTypeID = FieldTypes.DateTime Then
                    If Not newValue.Equals(New Date(1900, 1, 1)) Then
                      CType(parameters(batchnumber), Hashtable).Add("@myparamvalue_newvalue_" & totalrowsimpacted & "_" & columnposition, newValue.ToString)
                    Else
                      CType(parameters(batchnumber), Hashtable).Add("@myparamvalue_newvalue_" & totalrowsimpacted & "_" & columnposition, DBNull.Value)
                    End If
                  ElseIf r.RecordField.FieldTypeID = FieldTypes.Date Then
                    If Not newValue.Equals(New Date(1900, 1, 1)) Then
                      CType(parameters(batchnumber), Hashtable).Add("@myparamvalue_newvalue_" & totalrowsimpacted & "_" & columnposition, newValue.ToString)
                    Else
                      CType(parameters(batchnumber), Hashtable).Add("@myparamvalue_newvalue_" & totalrowsimpacted & "_" & columnposition, DBNull.Value)
                    End If
                  ElseIf (r.RecordField.FieldTypeID = FieldTypes.Lookup Or r.RecordField.FieldTypeID = FieldTypes.LookupName) Then
                    If IsNumeric(newValue) Then
                      ' Lookup values of zero or less are written as NULL.
                      If newValue > 0 Then
                        CType(parameters(batchnumber), Hashtable).Add("@myparamvalue_newvalue_" & totalrowsimpacted & "_" & columnposition, newValue.ToString)
                      Else
                        CType(parameters(batchnumber), Hashtable).Add("@myparamvalue_newvalue_" & totalrowsimpacted & "_" & columnposition, DBNull.Value)
                      End If
                    Else
                      CType(parameters(batchnumber), Hashtable).Add("@myparamvalue_newvalue_" & totalrowsimpacted & "_" & columnposition, DBNull.Value)
                    End If
                  ElseIf r.RecordField.FieldTypeID = FieldTypes.Number Then
                    ' Non-numeric text in a number field is written as NULL.
                    If IsNumeric(newValue) Then
                      CType(parameters(batchnumber), Hashtable).Add("@myparamvalue_newvalue_" & totalrowsimpacted & "_" & columnposition, newValue.ToString)
                    Else
                      CType(parameters(batchnumber), Hashtable).Add("@myparamvalue_newvalue_" & totalrowsimpacted & "_" & columnposition, DBNull.Value)
                    End If
                  Else
                    CType(parameters(batchnumber), Hashtable).Add("@myparamvalue_newvalue_" & totalrowsimpacted & "_" & columnposition, newValue.ToString)
                  End If

                  ' OldValue is filled only when a previous row existed and its value was not
                  ' null; otherwise the column is left out of the insert.
                  If Not oldvalue Is Nothing Then
                    If Not IsDBNull(oldvalue) Then
                      columnsforinsert2.Add("[OldValue]")
                      columnvaluesforinsert2.Add("@myparamvalue_oldvalue_" & totalrowsimpacted & "_" & columnposition)
                      If r.RecordField.FieldTypeID = FieldTypes.DateTime Then
                        If Not oldvalue.Equals(New Date(1900, 1, 1)) Then
                          CType(parameters(batchnumber), Hashtable).Add("@myparamvalue_oldvalue_" & totalrowsimpacted & "_" & columnposition, oldvalue.ToString)
                        Else
                          CType(parameters(batchnumber), Hashtable).Add("@myparamvalue_oldvalue_" & totalrowsimpacted & "_" & columnposition, DBNull.Value)
                        End If
                      ElseIf r.RecordField.FieldTypeID = FieldTypes.Date Then
                        If Not oldvalue.Equals(New Date(1900, 1, 1)) Then
                          CType(parameters(batchnumber), Hashtable).Add("@myparamvalue_oldvalue_" & totalrowsimpacted & "_" & columnposition, oldvalue.ToString)
                        Else
                          CType(parameters(batchnumber), Hashtable).Add("@myparamvalue_oldvalue_" & totalrowsimpacted & "_" & columnposition, DBNull.Value)
                        End If
                      ElseIf (r.RecordField.FieldTypeID = FieldTypes.Lookup Or r.RecordField.FieldTypeID = FieldTypes.LookupName) Then
                        If IsNumeric(oldvalue) Then
                          If oldvalue > 0 Then
                            CType(parameters(batchnumber), Hashtable).Add("@myparamvalue_oldvalue_" & totalrowsimpacted & "_" & columnposition, oldvalue.ToString)
                          Else
                            CType(parameters(batchnumber), Hashtable).Add("@myparamvalue_oldvalue_" & totalrowsimpacted & "_" & columnposition, DBNull.Value)
                          End If
                        End If
                      ElseIf r.RecordField.FieldTypeID = FieldTypes.Number Then
                        If IsNumeric(oldvalue) Then
                          CType(parameters(batchnumber), Hashtable).Add("@myparamvalue_oldvalue_" & totalrowsimpacted & "_" & columnposition, oldvalue.ToString)
                        Else
                          CType(parameters(batchnumber), Hashtable).Add("@myparamvalue_oldvalue_" & totalrowsimpacted & "_" & columnposition, DBNull.Value)
                        End If
                      Else
                        CType(parameters(batchnumber), Hashtable).Add("@myparamvalue_oldvalue_" & totalrowsimpacted & "_" & columnposition, oldvalue.ToString)
                      End If
                    End If
                  End If

                  ' INSERT ... SELECT takes FieldID from vwField rows matching the field name
                  ' and object, so an unmatched field inserts nothing and several matches insert
                  ' several rows; the trailing semicolon lets statements be concatenated.
                  CType(insertstatements(batchnumber), List(Of String)).Add("Insert Into [FieldHistory] (createdByID,lastModifiedByID,ParentID,ParentObjectID,FieldID" & IIf(columnsforinsert2.Count > 0, ",", "") & String.Join(",", columnsforinsert2.ToArray()) & ")" & " Select @createdByID_" & totalrowsimpacted & "_" & columnposition & ",@lastModifiedByID_" & totalrowsimpacted & "_" & columnposition & ",@ParentID_" & totalrowsimpacted & "_" & columnposition & ",@ParentObjectID_" & totalrowsimpacted & "_" & columnposition & ",ID" & IIf(columnvaluesforinsert2.Count > 0, ",", "") & String.Join(",", columnvaluesforinsert2.ToArray()) & " From vwField" & " Where [Name]=@fieldname_" & totalrowsimpacted & "_" & columnposition & " And [ObjectID]=@ObjectID_" & totalrowsimpacted & "_" & columnposition & ";")

                  ' Current user when known, otherwise the guest user, for both audit columns.
                  If _currentuserID > 0 Then
                    CType(parameters(batchnumber), Hashtable).Add("@createdByID_" & totalrowsimpacted & "_" & columnposition, _currentuserID)
                  Else
                    CType(parameters(batchnumber), Hashtable).Add("@createdByID_" & totalrowsimpacted & "_" & columnposition, _guestuserID)
                  End If

                  If _currentuserID > 0 Then
                    CType(parameters(batchnumber), Hashtable).Add("@lastModifiedByID_" & totalrowsimpacted & "_" & columnposition, _currentuserID)
                  Else
                    CType(parameters(batchnumber), Hashtable).Add("@lastModifiedByID_" & totalrowsimpacted & "_" & columnposition, _guestuserID)
                  End If

                  ' Parent object and lookup object are both the field's own object.
                  CType(parameters(batchnumber), Hashtable).Add("@parentobjectID_" & totalrowsimpacted & "_" & columnposition, r.RecordField.ObjectID)
                  CType(parameters(batchnumber), Hashtable).Add("@ParentID_" & totalrowsimpacted & "_" & columnposition, (id))
                  CType(parameters(batchnumber), Hashtable).Add("@ObjectID_" & totalrowsimpacted & "_" & columnposition, (r.RecordField.ObjectID))

                  ' The lookup name gets the same "__Name" to "ID" mapping as the comparison
                  ' above, via Tools.ReplaceString.
                  If r.RecordField.FieldTypeID = FieldTypes.LookupName Then
                    CType(parameters(batchnumber), Hashtable).Add("@fieldname_" & totalrowsimpacted & "_" & columnposition, Tools.ReplaceString(r.RecordField.Name, "__Name", "ID"))
                  Else
                    CType(parameters(batchnumber), Hashtable).Add("@fieldname_" & totalrowsimpacted & "_" & columnposition, r.RecordField.Name)
                  End If
                End If
              End If

            Next

          Next
        End If

      Next

    Catch ex As Exception
      ' Logs the failure with request details when a web request exists; nothing is rethrown,
      ' and the batches run afterwards.
      Dim e As New [Error](_connectionString, _currentuserID)
      e.Description = ex.Message.ToString()
      If Not ex.InnerException Is Nothing Then
        e.InnerException = ex.InnerException.ToString()
      End If
      If Not HttpContext.Current Is Nothing Then
        ' URL rebuilt from the request path and the raw query string.
        e.URL = HttpContext.Current.Request.Path & "?" & HttpContext.Current.Request.ServerVariables("QUERY_STRING")
        e.HostAddress = HttpContext.Current.Request.UserHostAddress.ToString()
      End If
      Dim errid As Integer = New Errors(_connectionString, _currentuserID).InsertError(e, True).RecordID
    End Try

    Dim affectedrows As Integer = 0

    ' Batches run in Hashtable enumeration order, which need not follow batch numbers.
    For Each batchnumber As Integer In insertstatements.Keys
      Dim lines As List(Of String) = CType(insertstatements(batchnumber), List(Of String))
      Dim sqlparameters As Hashtable = CType(parameters.Item(batchnumber), Hashtable)
      ' A batch whose records had no changed fields has no statements and is skipped.
      If lines.Count > 0 Then
        Try

          ' Each batch opens and closes the connection itself, so the connection must be closed
          ' between batches.
          _connection.Open()
          Dim command As SqlCommand = New SqlCommand()
          command.Connection = _connection
          command.CommandTimeout = _sqlCommandTimeout
          command.Parameters.Clear()

          If Not sqlparameters Is Nothing Then
            For Each spk As String In sqlparameters.Keys
              ' Each parameter's SQL type is inferred from its .NET value: dates go as strings,
              ' nulls as DBNull.
              command.Parameters.AddWithValue(spk, sqlparameters.Item(spk))
            Next
          End If

          ' All statements of a batch run in one round trip, followed by a select of the last
          ' identity value created in that scope.
          command.CommandText = String.Join("", lines.ToArray()) & "Select SCOPE_IDENTITY();"

          ' Receives the first column of the first row returned, the SCOPE_IDENTITY result; each
          ' batch overwrites it.
          Dim scalarresult As Object = command.ExecuteScalar()
          affectedrows = If(scalarresult Is Nothing OrElse IsDBNull(scalarresult), 0, CInt(scalarresult))

          _connection.Close()

        Catch ex As Exception

          ' Closes the connection so the caller can reuse it; batches already run are not undone
          ' here.
          If _connection.State = ConnectionState.Open Then
            _connection.Close()
          End If

          Return New Libraries.ReturnItem(False, ex.ToString(), 0)

        End Try
      End If
    Next
    ' With no batches run, the value returned is 0.
    Return New Libraries.ReturnItem(True, "Success", affectedrows)
  End Function

End Class
