' Stand-in for the PDM host's application API, backed by PostgreSQL. The types keep the names the
' hooks and pages use (ISmSession, ISmObject, ...); here they are plain classes, with only the
' members those files call. Each statement commits as it runs. Behaviours are recorded but not
' acted on: the stand-in checks no rights on writes and starts no hooks of its own.
Imports System.Globalization
Imports Npgsql
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList

Namespace SmarTeam.Std.Interop.SmarTeam.SmApplic

    Public Enum DatabaseOperationResultEnum
        DBOperationsSuccess = 0
        DBOperationsFailure = 1
    End Enum

    Public Enum RunQueryModeEnum
        RQFromDatabase = 1
        smRunFromSql = 1
    End Enum

    Public Enum SelectModeEnum
        SelectAll = 0
    End Enum

    Public Enum ConfirmOperationEnum
        conNone = 0
        ConfirmNo = 2
        CnfPropagate = 3
    End Enum

    Public Enum RevisionFilterEnum
        OnlyLatestRevision = 1
    End Enum

    ' An access type is the id of the host operation that it stands for (sm_operations).
    Public Enum AccessTypeEnum
        smModify = 2
    End Enum

    Public Enum SmDatabaseType
        smDBTypeMySql = 2
        smDBTypeOraDB = 4
    End Enum

    Public Class ISmSession
        Public ReadOnly Property USID As String = Guid.NewGuid().ToString("N")
        Public ReadOnly Property SessionName As String
        ' Values kept for the life of the session; a name never set reads as Nothing.
        Public ReadOnly Property GlobalData As New SmRecord
        Public ReadOnly Property Engine As New ISmEngine
        Public ReadOnly Property Database As ISmDatabase
        Public ReadOnly Property MetaInfo As ISmMetaInfo
        Public ReadOnly Property UserMetaInfo As ISmUserMetaInfo
        Public ReadOnly Property ObjectStore As ISmObjectStore

        ' Opens a session for the login on the database that the setting PMS_DB names.
        Public Sub New(ByVal Login As String)
            Database = New ISmDatabase(Setting("PMS_DB", "Host=localhost;Username=pms;Password=pms;Database=pms"))
            SessionName = Login & "-" & USID
            MetaInfo = New ISmMetaInfo(Database)
            UserMetaInfo = New ISmUserMetaInfo(Database, Login)
            ObjectStore = New ISmObjectStore(Me)
        End Sub

        Public ReadOnly Property DatabaseConnection As ISmDatabase
            Get
                Return Database
            End Get
        End Property
    End Class

    Public Class ISmEngine
        Public ReadOnly Property ServerMode As Boolean = True
    End Class

    Public Class ISmDatabase
        Private ReadOnly ConnectionString As String

        ' The code's Oracle branch (call, to_date, row UPDATE) is the one that runs on PostgreSQL.
        Public ReadOnly Property DatabaseType As SmDatabaseType = SmDatabaseType.smDBTypeMySql

        Friend Sub New(ByVal ConnectionString As String)
            Me.ConnectionString = ConnectionString
        End Sub

        Public Function ExecSQL3(ByVal Sql As String) As DatabaseOperationResultEnum
            Try
                Execute(Sql)
                Return DatabaseOperationResultEnum.DBOperationsSuccess
            Catch ex As PostgresException
                Console.Error.WriteLine("ExecSQL3: " & ex.Message)
                Return DatabaseOperationResultEnum.DBOperationsFailure
            End Try
        End Function

        ' Each statement has committed as it ran, so nothing is left to commit.
        Public Sub TransactionCommit()
        End Sub

        Private Function Command(ByVal Connection As NpgsqlConnection, ByVal Sql As String, ByVal Values() As Object) As NpgsqlCommand
            Dim cmd As New NpgsqlCommand(Sql, Connection)
            For i As Integer = 0 To Values.Length - 1
                cmd.Parameters.AddWithValue("p" & i, Values(i))
            Next
            Return cmd
        End Function

        ' Runs a statement whose values are the parameters @p0, @p1, ...
        Friend Sub Execute(ByVal Sql As String, ByVal ParamArray Values() As Object)
            Using conn As New NpgsqlConnection(ConnectionString)
                conn.Open()
                Command(conn, Sql, Values).ExecuteNonQuery()
            End Using
        End Sub

        ' The rows of a query, NULL as DBNull.
        Friend Function Query(ByVal Sql As String, ByVal ParamArray Values() As Object) As SmRecordList
            Dim result As New SmRecordList
            Using conn As New NpgsqlConnection(ConnectionString)
                conn.Open()
                Using reader = Command(conn, Sql, Values).ExecuteReader()
                    While reader.Read()
                        Dim r As SmRecord = result.AddRecord()
                        For i As Integer = 0 To reader.FieldCount - 1
                            r.Value(reader.GetName(i)) = reader.GetValue(i)
                        Next
                    End While
                End Using
            End Using
            Return result
        End Function
    End Class

    Public Class ISmClass
        Public ReadOnly Property ClassId As Short
        Public ReadOnly Property Name As String
        Public ReadOnly Property TableName As String
        Public ReadOnly Property SuperClassId As Short
        Friend ReadOnly IsTree As Boolean
        Friend SuperClass As ISmClass

        Friend Sub New(ByVal Row As SmRecord)
            ClassId = CShort(Row.Value("class_id"))
            Name = CStr(Row.Value("class_name"))
            TableName = CStr(Row.Value("table_name"))
            SuperClassId = If(IsDBNull(Row.Value("super_class_id")), -1S, CShort(Row.Value("super_class_id")))
            IsTree = CBool(Row.Value("is_tree"))
        End Sub

        Friend Function IsKindOf(ByVal Id As Integer) As Boolean
            Return ClassId = Id OrElse SuperClassId = Id
        End Function

        ' The tables that hold its attributes, the super class's first.
        Friend Function Tables() As List(Of String)
            Dim list As New List(Of String)
            If SuperClass IsNot Nothing Then list.Add(SuperClass.TableName)
            list.Add(TableName)
            Return list
        End Function
    End Class

    Public Class ISmOperation
        Public ReadOnly Property Id As Integer
        Public ReadOnly Property Name As String

        Friend Sub New(ByVal Id As Integer, ByVal Name As String)
            Me.Id = Id
            Me.Name = Name
        End Sub
    End Class

    Public Class ISmOperations
        Inherits List(Of ISmOperation)

        Public Function ItemByName(ByVal Name As String) As ISmOperation
            Return Find(Function(o) String.Equals(o.Name, Name, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    Public Class ISmMetaInfo
        Private ReadOnly Database As ISmDatabase
        Friend ReadOnly Classes As New List(Of ISmClass)
        ' Table name -> writable column name -> data type.
        Friend ReadOnly Columns As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(ByVal Database As ISmDatabase)
            Me.Database = Database
            Dim rows As SmRecordList = Database.Query("select class_id, class_name, table_name, super_class_id, is_tree from sm_classes")
            For i As Integer = 0 To rows.RecordCount - 1
                Classes.Add(New ISmClass(rows.GetRecord(i)))
            Next
            For Each c As ISmClass In Classes
                c.SuperClass = ClassById(c.SuperClassId)
            Next
            rows = Database.Query("select table_name, column_name, data_type from information_schema.columns" &
                                  " where table_schema = 'public' and is_generated = 'NEVER'")
            For i As Integer = 0 To rows.RecordCount - 1
                Dim table As String = CStr(rows.Value("table_name", i))
                If Not Columns.ContainsKey(table) Then Columns(table) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                Columns(table)(CStr(rows.Value("column_name", i))) = CStr(rows.Value("data_type", i))
            Next
        End Sub

        Public Function SmClassByName(ByVal Name As String) As ISmClass
            Return Classes.Find(Function(c) String.Equals(c.Name, Name, StringComparison.OrdinalIgnoreCase))
        End Function

        ' The data type of a class's attribute (a writable column of one of its tables); "" when none.
        Friend Function ColumnType(ByVal Cls As ISmClass, ByVal Name As String) As String
            For Each table As String In Cls.Tables()
                Dim type As String = Nothing
                If Columns(table).TryGetValue(Name, type) Then Return type
            Next
            Return ""
        End Function

        Friend Function ClassById(ByVal Id As Integer) As ISmClass
            Return Classes.Find(Function(c) c.ClassId = Id)
        End Function

        Public Function AllOperations(ByVal IncludeAll As Boolean) As ISmOperations
            Dim result As New ISmOperations
            Dim rows As SmRecordList = Database.Query("select object_id, op_name from sm_operations")
            For i As Integer = 0 To rows.RecordCount - 1
                result.Add(New ISmOperation(CInt(rows.Value("object_id", i)), CStr(rows.Value("op_name", i))))
            Next
            Return result
        End Function
    End Class

    Public Class ISmUserMetaInfo
        Private ReadOnly Database As ISmDatabase
        Public ReadOnly Property UserId As Integer
        Public ReadOnly Property UserLogin As String

        Friend Sub New(ByVal Database As ISmDatabase, ByVal Login As String)
            Me.Database = Database
            Dim rows As SmRecordList = Database.Query("select object_id from users where login = @p0", Login)
            If rows.RecordCount = 0 Then Throw New Exception("No user has the login '" & Login & "'.")
            UserId = CInt(rows.Value("object_id", 0))
            UserLogin = Login
        End Sub

        ' Allowed when one of the user's groups may run the operation on the object's class.
        Public Function OperationAllowedForObject(ByVal SmObject As ISmObject, ByVal OperationId As Integer) As Boolean
            Return Database.Query("select 1 from sm_operation_rights r join user_group g on g.grp_object_id = r.grp_object_id" &
                                  " where r.op_object_id = @p0 and g.usr_object_id = @p1 and (r.class_id is null or r.class_id = @p2)",
                                  OperationId, UserId, SmObject.ClassId).RecordCount > 0
        End Function
    End Class

    Public Class ISmBehavior
        Public Property ConfirmOperations As ConfirmOperationEnum
        Public Property CheckLinksOnDelete As Integer
        Public Property CheckAuthorization As Boolean = True
        Public Property InvokeScripts As Boolean = True

        Public Function Clone() As ISmBehavior
            Return CType(MemberwiseClone(), ISmBehavior)
        End Function
    End Class

    Public Class ISmSimpleQuery
        Private ReadOnly Database As ISmDatabase
        Public Property RunQueryMode As RunQueryModeEnum
        Public Property SelectMode As SelectModeEnum
        Public Property SelectStatement As String = ""
        Public Property QueryResult As New SmRecordList

        Friend Sub New(ByVal Database As ISmDatabase)
            Me.Database = Database
        End Sub

        ' An empty statement gives no rows.
        Public Sub Run()
            QueryResult = If(String.IsNullOrWhiteSpace(SelectStatement), New SmRecordList, Database.Query(SelectStatement))
        End Sub
    End Class

    Public Class ISmRoles
        Friend ReadOnly ClassIds As New List(Of Integer)

        Public Sub Add(ByVal ClassId As Integer, ByVal RoleName As String)
            ClassIds.Add(ClassId)
        End Sub
    End Class

    Public Class ISmSelectList
        ' Whole objects are retrieved, so the selected attributes need not be kept.
        Public Sub Add(ByVal AttributeName As String, ByVal RoleName As String, ByVal Flag As Boolean)
        End Sub
    End Class

    Public Class ISmQueryDefinition
        Public ReadOnly Property Roles As New ISmRoles
        Public ReadOnly Property [Select] As New ISmSelectList
    End Class

    Public Class ISmCompositeObject
        Inherits List(Of ISmObject)

        Public Function ItemByClassId(ByVal ClassId As Integer) As ISmObject
            Return Find(Function(o) o.SmClass.IsKindOf(ClassId))
        End Function
    End Class

    Public Class ISmCompositeObjects
        Inherits List(Of ISmCompositeObject)
    End Class

    Public Class ISmObjectStore
        Private ReadOnly Session As ISmSession
        Public ReadOnly Property DefaultBehavior As New ISmBehavior

        Friend Sub New(ByVal Session As ISmSession)
            Me.Session = Session
        End Sub

        Public Function NewSimpleQuery() As ISmSimpleQuery
            Return New ISmSimpleQuery(Session.Database)
        End Function

        Public Function NewQueryDefinition() As ISmQueryDefinition
            Return New ISmQueryDefinition
        End Function

        ' Nothing when the class or the object does not exist.
        Public Function RetrieveObject(ByVal ClassId As Integer, ByVal ObjectId As Integer) As ISmObject
            Dim c As ISmClass = Session.MetaInfo.ClassById(ClassId)
            If c Is Nothing Then Return Nothing
            Dim o As New ISmObject(Session, c, ObjectId, New SmRecord)
            Return If(o.Load(), o, Nothing)
        End Function

        ' The object named by the record's CLASS_ID and OBJECT_ID, holding the record's values.
        Public Function ObjectFromData(ByVal Record As SmRecord, ByVal Flag As Boolean) As ISmObject
            Dim c As ISmClass = Session.MetaInfo.ClassById(CInt(Record.Value("CLASS_ID")))
            If c Is Nothing Then Return Nothing
            Dim data As New SmRecord
            data.SetValues(Record)
            Return New ISmObject(Session, c, CInt(Record.Value("OBJECT_ID")), data)
        End Function
    End Class

    Public Class ISmObject
        Private ReadOnly Session As ISmSession
        Public ReadOnly Property SmClass As ISmClass
        Public ReadOnly Property ObjectId As Integer
        Public Property Data As SmRecord
        ' The values as last read from or written to the database.
        Private Stored As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(ByVal Session As ISmSession, ByVal SmClass As ISmClass, ByVal ObjectId As Integer, ByVal Data As SmRecord)
            Me.Session = Session
            Me.SmClass = SmClass
            Me.ObjectId = ObjectId
            Me.Data = Data
        End Sub

        Public ReadOnly Property ClassId As Short
            Get
                Return SmClass.ClassId
            End Get
        End Property

        Public ReadOnly Property ObjectStore As ISmObjectStore
            Get
                Return Session.ObjectStore
            End Get
        End Property

        Public ReadOnly Property Value(ByVal Name As String) As Object
            Get
                Return Data.Value(Name)
            End Get
        End Property

        Private ReadOnly Property Database As ISmDatabase
            Get
                Return Session.Database
            End Get
        End Property

        ' Reads the object's row, its super class's table joined with its own; False when there is
        ' none. A NULL date reads as DateTime.MinValue, any other NULL as Nothing.
        Friend Function Load() As Boolean
            Dim tables As List(Of String) = SmClass.Tables()
            Dim rows As SmRecordList = Database.Query("select * from " & String.Join(" join ", tables) &
                                                      If(tables.Count > 1, " using (object_id)", "") & " where object_id = @p0", ObjectId)
            If rows.RecordCount = 0 Then Return False
            Data = New SmRecord
            For Each name As String In rows.Headers.Names
                Data.Value(name) = FromColumn(rows.Value(name, 0), Session.MetaInfo.ColumnType(SmClass, name))
            Next
            Stored = New Dictionary(Of String, Object)(Data.Values, StringComparer.OrdinalIgnoreCase)
            Return True
        End Function

        Public Sub Retrieve()
            Load()
        End Sub

        ' Writes the attributes changed since the last read back to the tables that hold them.
        Public Sub UpdateEx(ByVal Behavior As ISmBehavior)
            For Each table As String In SmClass.Tables()
                Dim columns As Dictionary(Of String, String) = Session.MetaInfo.Columns(table)
                Dim sets As New List(Of String)
                Dim values As New List(Of Object) From {ObjectId}
                For Each kv In Data.Values
                    Dim old As Object = Nothing
                    Stored.TryGetValue(kv.Key, old)
                    If columns.ContainsKey(kv.Key) AndAlso Not String.Equals(kv.Key, "object_id", StringComparison.OrdinalIgnoreCase) _
                       AndAlso Not Equals(kv.Value, old) Then
                        sets.Add(kv.Key & " = @p" & values.Count)
                        values.Add(ToColumn(kv.Value, columns(kv.Key)))
                    End If
                Next
                If sets.Count > 0 Then
                    Database.Execute("update " & table & " set " & String.Join(", ", sets) & " where object_id = @p0", values.ToArray())
                End If
            Next
            Stored = New Dictionary(Of String, Object)(Data.Values, StringComparer.OrdinalIgnoreCase)
        End Sub

        Public Sub DeleteEx(ByVal Behavior As ISmBehavior)
            For Each table As String In SmClass.Tables()
                Database.Execute("delete from " & table & " where object_id = @p0", ObjectId)
            Next
        End Sub

        ' Removes the tree links to its children.
        Public Sub DeleteChildrenEx(Optional ByVal Filter As Object = Nothing, Optional ByVal Behavior As ISmBehavior = Nothing)
            For Each c As ISmClass In Session.MetaInfo.Classes.FindAll(Function(x) x.IsTree)
                Database.Execute("delete from " & c.TableName & " where object_id1 = @p0", ObjectId)
            Next
        End Sub

        ' Removes the tree link from Parent to this object (of any tree link class when LinkClassId is 0).
        Public Sub UnlinkParentEx(ByVal LinkClassId As Integer, ByVal Parent As ISmObject, ByVal Behavior As ISmBehavior)
            For Each c As ISmClass In Session.MetaInfo.Classes.FindAll(Function(x) x.IsTree AndAlso (LinkClassId = 0 OrElse x.ClassId = LinkClassId))
                Database.Execute("delete from " & c.TableName & " where object_id1 = @p0 and object_id2 = @p1", Parent.ObjectId, ObjectId)
            Next
        End Sub

        ' There is no desktop in the stand-in.
        Public Sub RemoveFromDesktopEx(ByVal Behavior As ISmBehavior)
        End Sub

        ' The newest revision of the same item (same TDM_ID).
        Public Function RetrieveLastRevisionObject(ByVal Filter As RevisionFilterEnum) As ISmObject
            Dim table As String = SmClass.Tables()(0)
            Dim rows As SmRecordList = Database.Query("select object_id from " & table & " where tdm_id = (select tdm_id from " & table &
                                                      " where object_id = @p0) order by revision desc, object_id desc limit 1", ObjectId)
            If rows.RecordCount = 0 Then Return Nothing
            Return ObjectStore.RetrieveObject(ClassId, CInt(rows.Value("object_id", 0)))
        End Function

        ' For a definition whose roles are a link class and a class of linked objects: each object of
        ' that class (or a subclass) linked to this one, with its link.
        Public Function RetrieveRelationsAndLinks(ByVal Definition As ISmQueryDefinition) As ISmCompositeObjects
            Dim roles As List(Of ISmClass) = Definition.Roles.ClassIds.ConvertAll(Function(id) Session.MetaInfo.ClassById(id))
            Dim link As ISmClass = roles.Find(Function(c) Session.MetaInfo.Columns(c.TableName).ContainsKey("object_id1"))
            Dim other As ISmClass = roles.Find(Function(c) c IsNot link)
            Dim rows As SmRecordList = Database.Query("select object_id, class_id1, object_id1, class_id2, object_id2 from " & link.TableName &
                                                      " where class_id = @p0 and ((class_id1 = @p1 and object_id1 = @p2) or (class_id2 = @p1 and object_id2 = @p2))",
                                                      link.ClassId, ClassId, ObjectId)
            Dim result As New ISmCompositeObjects
            For i As Integer = 0 To rows.RecordCount - 1
                Dim side As String = If(CInt(rows.Value("object_id1", i)) = ObjectId AndAlso CInt(rows.Value("class_id1", i)) = ClassId, "2", "1")
                Dim farClass As ISmClass = Session.MetaInfo.ClassById(CInt(rows.Value("class_id" & side, i)))
                If farClass IsNot Nothing AndAlso farClass.IsKindOf(other.ClassId) Then
                    result.Add(New ISmCompositeObject From {
                        ObjectStore.RetrieveObject(link.ClassId, CInt(rows.Value("object_id", i))),
                        ObjectStore.RetrieveObject(farClass.ClassId, CInt(rows.Value("object_id" & side, i)))})
                End If
            Next
            Return result
        End Function
    End Class

    Friend Module SmValues
        Friend Function IsDateType(ByVal DataType As String) As Boolean
            Return DataType.StartsWith("timestamp") OrElse DataType = "date"
        End Function

        ' The value as a column of the data type takes it. Nothing, an empty text for a non-text
        ' column and an unset date (DateTime.MinValue) are NULL.
        Friend Function ToColumn(ByVal v As Object, ByVal DataType As String) As Object
            Dim text As Boolean = DataType = "character varying" OrElse DataType = "text"
            If v Is Nothing OrElse IsDBNull(v) OrElse (Not text AndAlso TypeOf v Is String AndAlso CStr(v) = "") Then Return DBNull.Value
            Dim inv As CultureInfo = CultureInfo.InvariantCulture
            If IsDateType(DataType) Then
                Dim d As Date = If(TypeOf v Is Double, Date.FromOADate(CDbl(v)), Convert.ToDateTime(v, inv))
                Return If(d = Date.MinValue, DBNull.Value, CObj(d))
            End If
            Select Case DataType
                Case "integer", "smallint", "bigint" : Return Convert.ToInt64(v, inv)
                Case "numeric", "double precision", "real" : Return Convert.ToDecimal(v, inv)
                Case "boolean" : Return Convert.ToBoolean(v, inv)
                Case Else : Return Convert.ToString(v, inv)
            End Select
        End Function

        ' A column's value as records hold it: a NULL date is DateTime.MinValue, any other NULL Nothing.
        Friend Function FromColumn(ByVal v As Object, ByVal DataType As String) As Object
            If Not IsDBNull(v) Then Return v
            Return If(IsDateType(DataType), CObj(Date.MinValue), Nothing)
        End Function

        ' A setting from the application's configuration (web.config), else from the environment.
        Friend Function Setting(ByVal Name As String, ByVal DefaultValue As String) As String
            Dim v As String = System.Configuration.ConfigurationManager.AppSettings(Name)
            If String.IsNullOrEmpty(v) Then v = Environment.GetEnvironmentVariable(Name)
            Return If(String.IsNullOrEmpty(v), DefaultValue, v)
        End Function
    End Module

End Namespace
