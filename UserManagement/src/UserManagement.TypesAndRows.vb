Imports System.Data.SqlClient
Imports ELDANOR.Data.Models
Imports System.IO
Imports System.DirectoryServices
Imports ELDANOR.Common
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Description
Imports System.Net.Mail
Imports ELDANOR.Metadata

Partial Public Class UserManagement

#Region "Public Classes"

    ''' <summary>
    ''' Plain data holder that pairs an attribute name and value with a database field name.
    ''' DateTimeValue set to Nothing takes the structure default, DateTime.MinValue.
    ''' </summary>
    Public Class AD_Attribute
        Public Name As String = ""
        Public Value As String = ""
        Public DBField As String = ""
        Public DateTimeValue As DateTime = Nothing

    End Class

    ''' <summary>
    ''' One column/value pair read by SaveToDB. The runtime type of Value decides how it is written
    ''' into the SQL, and AllowNull decides whether a Nothing or DBNull value becomes SQL Null or an
    ''' empty string literal.
    ''' </summary>
    Public Class DBField
        Public AllowNull As Boolean = True
        Public FieldName As String = ""
        Public Value As Object

        Public Sub New(ByVal FieldName As String, ByVal Value As Object)
            Me.FieldName = FieldName
            Me.Value = Value
        End Sub
        ''' <summary>
        ''' The two-argument constructor leaves AllowNull at its default of True; this overload lets
        ''' the caller turn it off.
        ''' </summary>
        Public Sub New(ByVal FieldName As String, ByVal Value As Object, ByVal AllowNull As Boolean)
            Me.AllowNull = AllowNull
            Me.FieldName = FieldName
            Me.Value = Value
        End Sub
    End Class
    ''' <summary>
    ''' Every string field starts empty rather than Nothing, and BirthDay starts at
    ''' DateTime.MinValue.
    ''' </summary>
    Public Class StudentsTable_Info
        Public UserName As String = ""
        Public FirstName As String = ""
        Public LastName As String = ""
        Public City As String = ""
        Public PostalCode As String = ""
        Public Area As String = ""
        Public Street As String = ""
        Public PhoneNumber As String = ""
        Public MobilePhone As String = ""
        Public InternalPhone As String = ""
        Public AlternateEmail As String = ""
        Public PrivateMail As String = ""
        Public WorkMail As String = ""
        Public BirthDay As DateTime = Nothing

    End Class
    ''' <summary>
    ''' Field2Use defaults to "CPR". Pictures starts as an empty list, so callers can Add to it
    ''' without first creating it.
    ''' </summary>
    Public Class PictureLibrary
        Public Path As String = ""
        Public Username As String = ""
        Public Password As String = ""
        Public Domain As String = ""
        Public Field2Use As String = "CPR"
        Public ID As Integer = 0
        Public PictureLibraryPaths_ID As Integer = 0
        Public Pictures As New List(Of String)
    End Class
    ''' <summary>
    ''' DeniedSMS starts as True, so a fresh instance counts as having denied SMS until it is set
    ''' otherwise.
    ''' </summary>
    Public Class ContactInfo
        Public Email As String = ""
        Public PhoneNumber As String = ""
        Public DeniedSMS As Boolean = True
    End Class
    Public Class SMS
        Public PhoneNumber As String = ""
        Public EMail As String = ""
        Public Domain As String = ""
        Public Username As String = ""
        Public Message As String = ""
        Public NeverReceiveSMS As Boolean = False
    End Class
    ''' <summary>
    ''' IncludePageBreaks is the only option here that defaults to True; all the others start False.
    ''' </summary>
    Public Class MergeLetterOptions
        Public DoNotShowCurrent As Boolean = False
        Public ReturnLetterIfUserNotFound As Boolean = False
        Public BurnImageIntoHtml As Boolean = False
        Public includeImagesInMails As Boolean = False
        Public IncludePageBreaks As Boolean = True
    End Class

#End Region
    ''' <summary>
    ''' The members are numbered from 1, so a ConnectionType variable left at its default value 0
    ''' matches no named member.
    ''' </summary>
    Public Enum ConnectionType
        Oracle_Standard = 1
        Oracle_EZConnect = 2
    End Enum
    ''' <summary>
    ''' Inserts a new row or updates an existing one in TableName and returns the row's id. With ID
    ''' 0 (after the optional first-row lookup) it inserts and returns the identity value generated
    ''' by the insert. Otherwise it updates that row and returns the ID it was given, whether or not
    ''' any row matched.
    ''' </summary>
    Public Function SaveToDB(ID As Integer, TableName As String, DBFields As List(Of DBField), Optional UpdateFirstRow As Boolean = False) As Integer
        Dim SQLCommand As New SqlCommand
        Dim SQLDataReader As SqlDataReader
        Dim SQL As String = ""
        ' The same column name is used for the first-row lookup and for the Update's Where clause.
        Dim idColumnName As String = GetTableIDColumn(TableName)
        ' When UpdateFirstRow is set and no ID was given, the id of the first row read is used, so
        ' the call becomes an update. The Select has no Order By, so which row comes first is up
        ' to the server. An empty table leaves ID at 0, and the method falls through to an insert.
        If UpdateFirstRow = True And ID = 0 Then
            SQL = "Select " & idColumnName & " From " & TableName
            SQLCommand = New SqlCommand(SQL, SQLDBConnection)
            SQLDataReader = SQLCommand.ExecuteReader
            If SQLDataReader.HasRows Then
                SQLDataReader.Read()
                ID = SQLDataReader(idColumnName)
            End If
            ' The reader is closed before the main command runs on the same connection, because
            ' SqlClient refuses a second command while a reader is still open on a connection
            ' without MARS.
            SQLDataReader.Close()
        End If
        If ID = 0 Then                                                                                      ' Insert row if new user (UserRow_ID = 0)
            ' Column names are bracketed and any "]" inside them is doubled, so a column named a]b
            ' is written as [a]]b].
            SQL = "Insert Into [" & TableName & "] ("
            For Each DBField As DBField In DBFields
                SQL = SQL & "[" & DBField.FieldName.Replace("]", "]]") & "], "
            Next
            ' Mid drops the trailing ", " left by the loop, turning "[A], [B], " into "[A], [B]"
            ' before the Values list is opened.
            SQL = Mid(SQL, 1, SQL.Length - 2) & ")" & vbNewLine & "Values" & vbNewLine & "("
            For Each DBField As DBField In DBFields
                Dim SQLField As Object
                If IsNothing(DBField.Value) = False Then
                    ' The value's runtime type picks its SQL form. Strings are quoted with their
                    ' single quotes doubled. Booleans become the text 'True' or 'False', which SQL
                    ' Server converts to bit. DBNull is handled the same way as Nothing. Calls
                    ' such as Replace and Length on the Object value are late bound, which needs
                    ' Option Strict Off.
                    Select Case DBField.Value.GetType
                        Case Is = GetType(System.String)
                            SQLField = "'" & DBField.Value.Replace("'", "''") & "'"
                        Case Is = GetType(System.Boolean)
                            SQLField = "'" & DBField.Value & "'"
                        Case Is = GetType(DBNull)
                            If DBField.AllowNull = True Then
                                SQLField = "Null"
                            Else
                                SQLField = "''"
                            End If
                        Case Is = GetType(Decimal)
                            ' Decimal commas become dots, so a value shown as 12,5 under a
                            ' comma-decimal culture is sent as '12.5'.
                            SQLField = "'" & DBField.Value.ToString.Replace(",", ".") & "'"
                        Case Is = GetType(DateTime)
                            ' The helper's string is parsed with Convert style 105, which SQL
                            ' Server reads as dd-mm-yyyy.
                            SQLField = "Convert(datetime, '" & ConvertDateToSQL105String(DBField.Value) & "', 105)"
                        Case Is = GetType(Byte())                                                 ' Is the element BinaryData?
                            SQLField = "@Picture"
                            ' Binary data goes in as an Image parameter named @Picture, sized to
                            ' the array length, rather than as literal text.
                            SQLCommand.Parameters.Add("@Picture", SqlDbType.Image, DBField.Value.Length).Value = DBField.Value
                        Case Else
                            ' Parameter names come from the count of parameters already added, so
                            ' they stay distinct. For example, if @Picture was added earlier in
                            ' the same call, the next value becomes @P1.
                            Dim ParamName As String = "@P" & SQLCommand.Parameters.Count
                            SQLCommand.Parameters.AddWithValue(ParamName, DBField.Value)
                            SQLField = ParamName
                    End Select
                Else
                    If DBField.AllowNull = True Then
                        SQLField = "Null"
                    Else
                        SQLField = "''"
                    End If
                End If
                SQL = SQL & SQLField & ", "
            Next
            SQL = Mid(SQL, 1, SQL.Length - 2) & ")" & vbNewLine
            ' SCOPE_IDENTITY returns the identity created by this insert in the same batch.
            ' ExecuteScalar reads it below, and the result is implicitly converted into the
            ' Integer ID.
            SQL = SQL & "SELECT SCOPE_IDENTITY() As ID" & vbNewLine
        Else
            ' The update branch renders each value with the same type rules as the insert branch,
            ' but writes each column as "[Col] = value".
            SQL = "Update [" & TableName & "] Set "
            For i As Integer = 0 To DBFields.Count - 1
                Dim SQLField As Object
                If IsNothing(DBFields(i).Value) = False Then
                    Select Case DBFields(i).Value.GetType
                        Case Is = GetType(System.String)
                            SQLField = "'" & DBFields(i).Value.Replace("'", "''") & "'"
                        Case Is = GetType(System.Boolean)
                            SQLField = "'" & DBFields(i).Value & "'"
                        Case Is = GetType(Decimal)
                            SQLField = "'" & DBFields(i).Value.ToString.Replace(",", ".") & "'"
                        Case Is = GetType(DBNull)
                            If DBFields(i).AllowNull = True Then
                                SQLField = "Null"
                            Else
                                SQLField = "''"
                            End If
                        Case Is = GetType(DateTime)
                            SQLField = "Convert(datetime, '" & ConvertDateToSQL105String(DBFields(i).Value) & "', 105)"
                        Case Is = GetType(Byte())                                               ' Is the element BinaryData?
                            SQLField = "@Picture"
                            SQLCommand.Parameters.Add("@Picture", SqlDbType.Image, DBFields(i).Value.Length).Value = DBFields(i).Value
                        Case Else
                            Dim ParamName As String = "@P" & SQLCommand.Parameters.Count
                            SQLCommand.Parameters.AddWithValue(ParamName, DBFields(i).Value)
                            SQLField = ParamName
                    End Select
                Else
                    If DBFields(i).AllowNull = True Then
                        SQLField = "Null"
                    Else
                        SQLField = "''"
                    End If
                End If
                SQL = SQL & "[" & DBFields(i).FieldName.Replace("]", "]]") & "] = " & SQLField & ", "
            Next
            SQL = Mid(SQL, 1, SQL.Length - 2)
            ' The id is appended as a number, giving, for example, "Where (<id column> = 42)".
            SQL = SQL & vbNewLine & " Where (" & idColumnName & " = " & ID & ")"
        End If
        ' The connection is set here because SQLCommand was either created empty or replaced by
        ' the lookup command, and it must carry any parameters added above.
        SQLCommand.Connection = SQLDBConnection
        SQLCommand.CommandText = SQL
        ' ID is still 0 only when the insert branch was built, so only then is the scalar identity
        ' result captured.
        If ID = 0 Then
            ID = SQLCommand.ExecuteScalar
        Else
            SQLCommand.ExecuteNonQuery()
        End If
        Return ID
    End Function
    ''' <summary>
    ''' Deletes the row whose id column equals ID. An ID of 0 builds the statement but never runs
    ''' it, so 0 acts as "no row". The affected-row count is stored in the ByVal parameter and
    ''' discarded.
    ''' </summary>
    Public Sub DeleteFromDB(ID As Integer, TableName As String)
        Dim SQLCommand As New SqlCommand
        Dim SQL As String = ""
        SQL = "Delete From " & TableName & " Where (" & GetTableIDColumn(TableName) & " = " & ID & ")"
        SQLCommand.Connection = SQLDBConnection
        SQLCommand.CommandText = SQL
        If ID <> 0 Then
            ID = SQLCommand.ExecuteNonQuery
        End If
    End Sub


    ''' <summary>
    ''' Get MetaData
    ''' </summary>
    ''' <param name="Options">
    ''' MetadataProgram As String
    ''' Username As String
    ''' JoinValues As Boolean
    ''' Separator As String
    ''' SQLSentence As String
    ''' SettingsID As Integer
    ''' </param>
    ''' <returns>The MetaData</returns>
    Public Function GetMetadata(ByVal Options As MetadataOptions) As List(Of Metadata)
        ' The stored procedure is called through Exec text with six positional parameters, so
        ' their order must match the procedure's signature.
        Dim SQLCommand As New SqlCommand()
        SQLCommand.CommandText = "Exec SP_Get_MetaDataNew @MetadataProgram, @Username, @JoinValues, @Separator, @SQLSentence, @SettingsID"
        ' MetadataProgram is passed as its Integer value.
        SQLCommand.Parameters.AddWithValue("@MetadataProgram", CInt(Options.MetadataProgram))
        ' A Nothing Username or Separator is sent as an empty string rather than omitted.
        SQLCommand.Parameters.AddWithValue("@Username", If(Options.Username, ""))
        ' CStr turns the Boolean into the text "True" or "False", so the procedure receives a
        ' string here, not a bit.
        SQLCommand.Parameters.AddWithValue("@JoinValues", CStr(Options.JoinValues))
        SQLCommand.Parameters.AddWithValue("@Separator", If(Options.Separator, ""))
        SQLCommand.Parameters.AddWithValue("@SQLSentence", Options.SQLSentence)
        SQLCommand.Parameters.AddWithValue("@SettingsID", Options.SettingsID)
        SQLCommand.Connection = SQLDBConnection
        SQLCommand.CommandType = CommandType.Text
        ' CommandTimeOut comes from the class, so a long-running procedure is bounded by the same
        ' limit as CopyTable_Execute.
        SQLCommand.CommandTimeout = CommandTimeOut
        Dim SQLDataAdapter As New SqlDataAdapter(SQLCommand)
        Dim DataSet As New DataSet()
        SQLDataAdapter.Fill(DataSet)
        ' Only the first result set is read. An empty result returns a new empty list, so callers
        ' always get a list back and never Nothing.
        If DataSet.Tables(0).Rows.Count <> 0 Then
            Dim MetadataList As New List(Of Metadata)
            For Each DataRow As DataRow In DataSet.Tables(0).Rows
                Dim Metadata As New Metadata
                ' Only Template and TemplateNumber are checked for DBNull (becoming Nothing and
                ' 0). The other columns are assigned directly and are expected to hold values.
                Metadata.DBField = DataRow("DBField")
                Metadata.FoundInTable = DataRow("FoundInTable")
                Metadata.KeyName = DataRow("KeyName")
                Metadata.ObjectName = DataRow("ObjectName")
                Metadata.Required = DataRow("Required")
                Metadata.StaticTextPost = DataRow("StaticTextPost")
                Metadata.StaticTextPre = DataRow("StaticTextPre")
                Metadata.Value = DataRow("Value")
                Metadata.Template = If(DataRow("Template") Is DBNull.Value, Nothing, DataRow("Template"))
                Metadata.TemplateNumber = If(DataRow("TemplateNumber") Is DBNull.Value, 0, DataRow("TemplateNumber"))
                MetadataList.Add(Metadata)
            Next
            Return MetadataList
        Else
            Return New List(Of Metadata)
        End If
    End Function

    ''' <summary>
    ''' This method copies a table to another table in the database. Data will be placed in like columns
    ''' </summary>
    ''' <param name="SourceTableName">The name of the table to be copied from.</param>
    ''' <param name="DestinationTableName">The name of the table to transfer data to.</param>
    ''' <param name="ExcludedColumns">The columns in the source table that are not to be copied to the destination table.</param>
    ''' <param name="Where">(Optional) Can be used to filter the source table data.</param>
    Public Sub CopyTable_Execute(SourceTableName As String, DestinationTableName As String, ExcludedColumns As List(Of String), Optional ByVal Where As String = "")
        ' An empty string from CopyTable means a table was missing, its field names could not be
        ' read, or no column qualified. In those cases nothing is executed.
        Dim SQL As String = CopyTable(SourceTableName, DestinationTableName, ExcludedColumns, Where)
        If SQL = "" Then Exit Sub
        Dim SQLCommand As New SqlClient.SqlCommand(SQL, SQLDBConnection)
        SQLCommand.CommandTimeout = CommandTimeOut
        SQLCommand.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' This method copies a table to another table in the database. Data will be placed in like columns
    ''' </summary>
    ''' <param name="SourceTableName">The name of the table to be copied from.</param>
    ''' <param name="DestinationTableName">The name of the table to transfer data to.</param>
    ''' <param name="ExcludedColumns">The columns in the source table that are not to be copied to the destination table.</param>
    ''' <param name="Where">(Optional) Can be used to filter the source table data.</param>
    ''' <returns>SQL syntax </returns>
    Public Function CopyTable(SourceTableName As String, DestinationTableName As String, ExcludedColumns As List(Of String), Optional ByVal Where As String = "") As String
        Dim SQL As String = ""
        ' Both tables must exist before their column lists are read.
        If DoesTableExist(SourceTableName) = False Then Return ""
        If DoesTableExist(DestinationTableName) = False Then Return ""
        Dim SourceTableFieldNames() As String = GetTableFieldNames(SourceTableName)
        Dim DestinationTableFieldNames() As String = GetTableFieldNames(DestinationTableName)
        ' Or evaluates both checks; either field list being Nothing ends the copy with an empty
        ' result.
        If SourceTableFieldNames Is Nothing Or DestinationTableFieldNames Is Nothing Then Return ""
        ' Source names are lowercased so that column matching ignores case.
        For i As Integer = 0 To SourceTableFieldNames.Length - 1
            SourceTableFieldNames(i) = SourceTableFieldNames(i).ToLower
        Next
        ' ExcludedColumns is lowercased in place, so the caller's list comes back changed after
        ' the call.
        For i As Integer = 0 To ExcludedColumns.Count - 1
            ExcludedColumns(i) = ExcludedColumns(i).ToLower
        Next
        Dim Fieldnames As String = ""
        ' Destination columns drive the list, so it keeps their casing and order. For example,
        ' source {ID, Name, Age}, destination {id, NAME, City} and excluded {"Id"} give just
        ' "NAME".
        For Each FieldName As String In DestinationTableFieldNames
            If SourceTableFieldNames.Contains(FieldName.ToLower) And (ExcludedColumns.Contains(FieldName.ToLower) = False) Then
                Fieldnames = Fieldnames & ", " & FieldName
            End If
        Next
        If Fieldnames = "" Then Return ""
        ' The list is built with a leading ", ", and starting at character 3 removes it: ", A, B"
        ' becomes "A, B".
        Fieldnames = Mid(Fieldnames, 3, Fieldnames.Length)
        ' The Where text follows the keyword "Where" and a newline, so callers pass only the
        ' condition, without the keyword.
        SQL = vbNewLine & "Insert Into " & DestinationTableName & " (" & Fieldnames & ")" & vbNewLine & _
              "Select " & Fieldnames & vbNewLine & _
              "From " & SourceTableName & vbNewLine & _
              If(Where <> "", "Where " & vbNewLine & Where, "")
        Return SQL
    End Function

    ''' <summary>
    ''' The binding is held as Object, so these member calls are late bound and work on any binding
    ''' that exposes them. A binding without them throws at run time. Security.Mode is first set to
    ''' Message and is then always overwritten by the scheme check below.
    ''' </summary>
    Public Sub Set_WebRef_Settings(Endpnt As ServiceEndpoint, TimeOut As Integer)
        Dim CurrentBinding As Object = Endpnt.Binding
        CurrentBinding.MaxReceivedMessageSize = Int32.MaxValue
        CurrentBinding.Security.Mode = SecurityMode.Message
        ' An https listen address gets Transport security; any other scheme gets
        ' TransportCredentialOnly, which sends credentials over plain HTTP.
        If Endpnt.ListenUri.AbsoluteUri.ToLower.StartsWith("https://") Then
            CurrentBinding.Security.[Mode] = BasicHttpSecurityMode.Transport
        Else
            CurrentBinding.Security.[Mode] = BasicHttpSecurityMode.TransportCredentialOnly
        End If
        ' TimeOut is in minutes, so 5 sets the open, send and receive timeouts to 00:05:00.
        CurrentBinding.OpenTimeout = System.TimeSpan.FromMinutes(TimeOut)
        CurrentBinding.SendTimeout = System.TimeSpan.FromMinutes(TimeOut)
        CurrentBinding.ReceiveTimeout = System.TimeSpan.FromMinutes(TimeOut)
        Endpnt.Binding = CurrentBinding
        ConfigureClientEndPoint(Endpnt)
    End Sub

    ''' <summary>
    ''' Raises the message and buffer size limits to Integer.MaxValue and sets the send and receive
    ''' timeouts in minutes for three binding families. Any other binding type throws. Unlike
    ''' Set_WebRef_Settings, it leaves the open timeout and the security mode untouched.
    ''' </summary>
    Public Sub UpdateEndPointSettings(ByRef EndPoint As ServiceEndpoint, ByVal TimeOut As Integer)
        If TypeOf EndPoint.Binding Is System.ServiceModel.BasicHttpBinding Then
            CType(EndPoint.Binding, BasicHttpBinding).MaxReceivedMessageSize = Integer.MaxValue
            CType(EndPoint.Binding, BasicHttpBinding).MaxBufferPoolSize = Integer.MaxValue
            CType(EndPoint.Binding, BasicHttpBinding).MaxBufferSize = Integer.MaxValue
            CType(EndPoint.Binding, BasicHttpBinding).SendTimeout = TimeSpan.FromMinutes(TimeOut)
            CType(EndPoint.Binding, BasicHttpBinding).ReceiveTimeout = TimeSpan.FromMinutes(TimeOut)
        ElseIf TypeOf EndPoint.Binding Is System.ServiceModel.WSHttpBindingBase Then
            CType(EndPoint.Binding, System.ServiceModel.WSHttpBindingBase).MaxReceivedMessageSize = Integer.MaxValue
            CType(EndPoint.Binding, System.ServiceModel.WSHttpBindingBase).MaxBufferPoolSize = Integer.MaxValue
            CType(EndPoint.Binding, System.ServiceModel.WSHttpBindingBase).SendTimeout = TimeSpan.FromMinutes(TimeOut)
            CType(EndPoint.Binding, System.ServiceModel.WSHttpBindingBase).ReceiveTimeout = TimeSpan.FromMinutes(TimeOut)
        ElseIf TypeOf EndPoint.Binding Is System.ServiceModel.Channels.CustomBinding Then
            ' GetType Is compares exact types. Because HttpsTransportBindingElement derives from
            ' HttpTransportBindingElement, a plain Http element and an Https element each need
            ' their own branch.
            If CType(EndPoint.Binding, CustomBinding).Elements.Find(Of System.ServiceModel.Channels.TransportBindingElement)().GetType Is GetType(HttpTransportBindingElement) Then
                CType(EndPoint.Binding, CustomBinding).Elements.Find(Of System.ServiceModel.Channels.TransportBindingElement)().MaxReceivedMessageSize = Integer.MaxValue
                CType(EndPoint.Binding, CustomBinding).Elements.Find(Of System.ServiceModel.Channels.TransportBindingElement)().MaxBufferPoolSize = Integer.MaxValue
            ElseIf CType(EndPoint.Binding, CustomBinding).Elements.Find(Of System.ServiceModel.Channels.TransportBindingElement)().GetType Is GetType(HttpsTransportBindingElement) Then
                CType(EndPoint.Binding, CustomBinding).Elements.Find(Of System.ServiceModel.Channels.HttpsTransportBindingElement)().MaxReceivedMessageSize = Integer.MaxValue
                CType(EndPoint.Binding, CustomBinding).Elements.Find(Of System.ServiceModel.Channels.HttpsTransportBindingElement)().MaxBufferPoolSize = Integer.MaxValue
            Else
                Throw New Exception("transport binding element not supported. Transport binding type = " & CType(EndPoint.Binding, CustomBinding).Elements.First.GetType.ToString)
            End If
            ' New TimeSpan(0, TimeOut, 0) is TimeOut minutes, the same length the other branches
            ' get from FromMinutes.
            EndPoint.Binding.SendTimeout = New TimeSpan(0, TimeOut, 0)
            EndPoint.Binding.ReceiveTimeout = New TimeSpan(0, TimeOut, 0)
        Else
            Throw New Exception("Binding type not supported. Binding type = " & EndPoint.Binding.GetType.ToString)
        End If
        ' Every supported binding ends here so that object-graph limits are raised as well as
        ' transport limits.
        ConfigureClientEndPoint(EndPoint)
    End Sub

    ''' <summary>
    ''' For each contract operation that uses the DataContractSerializer, raises
    ''' MaxItemsInObjectGraph to Integer.MaxValue. Operations without that behavior, such as those
    ''' using the XmlSerializer, are left as they are.
    ''' </summary>
    Private Sub ConfigureClientEndPoint(EndPoint As ServiceEndpoint)
        For Each operation As OperationDescription In EndPoint.Contract.Operations

            Dim dataContractBehaviorValue As Description.DataContractSerializerOperationBehavior = operation.Behaviors.Find(Of Description.DataContractSerializerOperationBehavior)()
            If dataContractBehaviorValue IsNot Nothing Then
                dataContractBehaviorValue.MaxItemsInObjectGraph = Integer.MaxValue
            End If
        Next
    End Sub
End Class
