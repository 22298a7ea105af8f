' Stand-in for the PDM host program. It opens a session, performs one operation on an object or a
' link, or several separated by a lone --then, and calls the hook functions named for each
' operation before, instead of or after it, in that one session, the way the host calls registered
' hooks. It prints each hook's result and the record it returned (ThirdPar), or its error message;
' a failing operation ends the run.
'
'   SmHost add <class> [ATTR=value ...] [hooks]
'   SmHost update|delete|revise|release <class> <object id> [ATTR=value ...] [hooks]
'   SmHost link <link class> <class 1> <object id 1> <class 2> <object id 2> [ATTR=value ...] [hooks]
'   SmHost unlink <link class> <link object id> [hooks]
'   hooks: --before=Name --instead=Name --after=Name, each as often as needed
'   SmHost <operation> [hooks] --then <operation> [hooks] ...
'
' FirstPar carries CLASS_ID, OBJECT_ID (after an add, for the after hooks) and the attributes given;
' a link's record also carries CLASS_ID1, OBJECT_ID1, CLASS_ID2, OBJECT_ID2 and, for a tree link,
' PAR_CLASS_ID, PAR_OBJECT_ID, SON_CLASS_ID, SON_OBJECT_ID (object 1 is the parent). What a before
' hook puts in ThirdPar is what the operation writes.
Imports System.Globalization
Imports System.Reflection
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList
Imports SmarTeam.Std.Interop.SmarTeam.SmartServerHook

Public Module SmHost

    Private ReadOnly OperationNames As New Dictionary(Of String, String) From {
        {"add", "Add"}, {"update", "Update"}, {"delete", "Delete"}, {"link", "Link"},
        {"unlink", "Unlink"}, {"revise", "New Revision"}, {"release", "Release"}}

    Public Function Main(ByVal Args() As String) As Integer
        Try
            Dim session As New ISmSession(Setting("PMS_LOGIN", "admin"))
            Dim words As New List(Of String)
            For Each arg As String In Args.Concat({"--then"})
                If arg <> "--then" Then
                    words.Add(arg)
                ElseIf Run(session, words.ToArray()) <> 0 Then
                    Return 1
                Else
                    words.Clear()
                End If
            Next
            Return 0
        Catch ex As Exception
            Console.WriteLine("error: " & ex.Message)
            Return 1
        End Try
    End Function

    Public Function Run(ByVal Session As ISmSession, ByVal Args() As String) As Integer
        Dim hooks As New List(Of KeyValuePair(Of HookStageEnum, String))
        Dim words As New List(Of String)
        Dim attributes As New List(Of String)
        For Each arg As String In Args
            If arg.StartsWith("--") Then
                Dim parts() As String = arg.Substring(2).Split("="c)
                hooks.Add(New KeyValuePair(Of HookStageEnum, String)(CType([Enum].Parse(GetType(HookStageEnum), parts(0), True), HookStageEnum), parts(1)))
            ElseIf arg.Contains("=") Then
                attributes.Add(arg)
            Else
                words.Add(arg)
            End If
        Next
        Dim op As String = words(0).ToLowerInvariant()
        If Not OperationNames.ContainsKey(op) Then Throw New Exception("Unknown operation '" & words(0) & "'.")
        Dim cls As ISmClass = ClassNamed(Session, words(1))

        Dim firstPar As New SmRecordList
        Dim record As SmRecord = firstPar.AddRecord()
        record.Value("CLASS_ID") = cls.ClassId
        If op = "link" Then
            record.Value("CLASS_ID1") = ClassNamed(Session, words(2)).ClassId
            record.Value("OBJECT_ID1") = CInt(words(3))
            record.Value("CLASS_ID2") = ClassNamed(Session, words(4)).ClassId
            record.Value("OBJECT_ID2") = CInt(words(5))
        ElseIf op <> "add" Then
            record.Value("OBJECT_ID") = CInt(words(2))
        End If
        If op = "unlink" Then
            Dim link As ISmObject = Retrieve(Session, cls, CInt(words(2)))
            For Each name As String In {"CLASS_ID1", "OBJECT_ID1", "CLASS_ID2", "OBJECT_ID2"}
                record.Value(name) = link.Data.Value(name)
            Next
        End If
        If cls.IsTree Then
            record.Value("PAR_CLASS_ID") = record.Value("CLASS_ID1")
            record.Value("PAR_OBJECT_ID") = record.Value("OBJECT_ID1")
            record.Value("SON_CLASS_ID") = record.Value("CLASS_ID2")
            record.Value("SON_OBJECT_ID") = record.Value("OBJECT_ID2")
        End If
        For Each attribute As String In attributes
            Dim name As String = attribute.Substring(0, attribute.IndexOf("="c))
            record.Value(name) = Typed(Session, cls, name, attribute.Substring(name.Length + 1))
        Next

        Dim operation As ISmOperation = Session.MetaInfo.AllOperations(True).ItemByName(OperationNames(op))
        Dim thirdPar As New SmRecordList
        If Not CallHooks(Session, hooks, HookStageEnum.Before, cls, operation, firstPar, thirdPar) Then Return 1
        If hooks.Exists(Function(h) h.Key = HookStageEnum.Instead) Then
            If Not CallHooks(Session, hooks, HookStageEnum.Instead, cls, operation, firstPar, New SmRecordList) Then Return 1
        Else
            Perform(Session, op, cls, If(thirdPar.RecordCount > 0, thirdPar, firstPar).GetRecord(0), record)
        End If
        Return If(CallHooks(Session, hooks, HookStageEnum.After, cls, operation, firstPar, New SmRecordList), 0, 1)
    End Function

    Private Function ClassNamed(ByVal Session As ISmSession, ByVal Name As String) As ISmClass
        Dim cls As ISmClass = Session.MetaInfo.SmClassByName(Name)
        If cls Is Nothing Then Throw New Exception("Unknown class '" & Name & "'.")
        Return cls
    End Function

    Private Function Retrieve(ByVal Session As ISmSession, ByVal Cls As ISmClass, ByVal ObjectId As Integer) As ISmObject
        Dim obj As ISmObject = Session.ObjectStore.RetrieveObject(Cls.ClassId, ObjectId)
        If obj Is Nothing Then Throw New Exception(Cls.Name & " " & ObjectId & " does not exist.")
        Return obj
    End Function

    ' The text of an attribute as the column that holds it takes it; a NULL date is DateTime.MinValue.
    Private Function Typed(ByVal Session As ISmSession, ByVal Cls As ISmClass, ByVal Name As String, ByVal Text As String) As Object
        Dim type As String = Session.MetaInfo.ColumnType(Cls, Name)
        If type = "" Then Return Text
        Dim v As Object = FromColumn(ToColumn(Text, type), type)
        Return If(TypeOf v Is Long, CInt(v), v)
    End Function

    ' Calls the hooks of one stage in order; False after one that fails or refuses.
    Private Function CallHooks(ByVal Session As ISmSession, ByVal Hooks As List(Of KeyValuePair(Of HookStageEnum, String)),
                               ByVal Stage As HookStageEnum, ByVal Cls As ISmClass, ByVal Operation As ISmOperation,
                               ByVal FirstPar As SmRecordList, ByVal ThirdPar As SmRecordList) As Boolean
        Dim scripts As Assembly = Assembly.Load("PMSServerSideScript")
        For Each hook In Hooks.FindAll(Function(h) h.Key = Stage)
            Dim method As MethodInfo = scripts.GetTypes().SelectMany(Function(t) t.GetMethods()).FirstOrDefault(Function(m) m.Name = hook.Value)
            If method Is Nothing Then Throw New Exception("No hook function '" & hook.Value & "'.")
            Try
                Dim result As Object = method.Invoke(Nothing, New Object() {Session, CInt(Cls.ClassId), Operation, Stage, "", FirstPar, New SmRecordList, ThirdPar})
                Console.WriteLine(hook.Value & ": " & CInt(result))
                For i As Integer = 0 To ThirdPar.RecordCount - 1
                    For Each name As String In ThirdPar.Headers.Names
                        Console.WriteLine("  " & name & " = " & Convert.ToString(ThirdPar.Value(name, i), CultureInfo.InvariantCulture))
                    Next
                Next
                If CInt(result) <> 0 Then Return False
            Catch ex As TargetInvocationException
                Console.WriteLine(hook.Value & ": error: " & ex.InnerException.Message)
                Return False
            End Try
        Next
        Return True
    End Function

    ' Performs the operation with the values of Written; FirstPar takes the new OBJECT_ID of an add,
    ' a link or a new revision, as the after hooks read it.
    Private Sub Perform(ByVal Session As ISmSession, ByVal Op As String, ByVal Cls As ISmClass, ByVal Written As SmRecord, ByVal FirstPar As SmRecord)
        Dim behavior As New ISmBehavior
        Select Case Op
            Case "add", "link"
                Dim id As Integer = NewObjectId(Session)
                Written.Value("OBJECT_ID") = id
                Insert(Session, Cls, Written)
                FirstPar.Value("OBJECT_ID") = id
            Case "update", "release"
                Dim obj As ISmObject = Retrieve(Session, Cls, CInt(Written.Value("OBJECT_ID")))
                obj.Data.SetValues(Written)
                If Op = "release" Then obj.Data.Value("STATE") = 3
                obj.UpdateEx(behavior)
            Case "delete", "unlink"
                Retrieve(Session, Cls, CInt(Written.Value("OBJECT_ID"))).DeleteEx(behavior)
            Case "revise"
                Dim data As SmRecord = Retrieve(Session, Cls, CInt(Written.Value("OBJECT_ID"))).Data
                Dim id As Integer = NewObjectId(Session)
                data.Value("PAR_REVISION") = data.Value("REVISION")
                data.Value("REVISION") = CInt(data.Value("REVISION")) + 1
                data.Value("OBJECT_ID") = id
                Insert(Session, Cls, data)
                FirstPar.Value("OBJECT_ID") = id
        End Select
        Console.WriteLine(Op & ": " & Cls.Name & " " & CInt(FirstPar.Value("OBJECT_ID")))
    End Sub

    Private Function NewObjectId(ByVal Session As ISmSession) As Integer
        Return CInt(Session.Database.Query("select nextval('sm_object_id_seq') as id").Value("id", 0))
    End Function

    ' Inserts the object's row in each table of its class, with the record's values for its columns.
    Private Sub Insert(ByVal Session As ISmSession, ByVal Cls As ISmClass, ByVal Record As SmRecord)
        Record.Value("CLASS_ID") = Cls.ClassId
        For Each table As String In Cls.Tables()
            Dim columns As Dictionary(Of String, String) = Session.MetaInfo.Columns(table)
            Dim names As New List(Of String)
            Dim values As New List(Of Object)
            For Each kv In Record.Values
                If columns.ContainsKey(kv.Key) Then
                    names.Add(kv.Key)
                    values.Add(ToColumn(kv.Value, columns(kv.Key)))
                End If
            Next
            Session.Database.Execute("insert into " & table & " (" & String.Join(", ", names) & ") values (" &
                                     String.Join(", ", Enumerable.Range(0, names.Count).Select(Function(i) "@p" & i)) & ")", values.ToArray())
        Next
    End Sub

End Module
