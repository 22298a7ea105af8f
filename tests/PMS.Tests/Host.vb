Imports System.IO
Imports System.Text.RegularExpressions
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList
Imports Xunit

' Tests share one database and the console, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the host program in-process, on the database that setup-db.sh made, and reads the results.
''' </summary>
Public Module Host
    Public LastCode As Integer

    Public Function NewSession() As ISmSession
        Return New ISmSession("admin")
    End Function

    ' One host-program operation in the session: what it printed; its exit code goes to LastCode.
    Public Function Run(ByVal Session As ISmSession, ByVal ParamArray Args() As String) As String
        Dim output As New StringWriter
        Dim console As TextWriter = System.Console.Out
        System.Console.SetOut(output)
        Try
            LastCode = SmHost.Run(Session, Args)
        Finally
            System.Console.SetOut(console)
        End Try
        Return output.ToString()
    End Function

    ' The object id of what the operation added (an object, a link or a new revision).
    Public Function Created(ByVal Output As String) As Integer
        Return CInt(Regex.Match(Output, "^(add|link|revise): .* (\d+)\r?$", RegexOptions.Multiline).Groups(2).Value)
    End Function

    Public Function Add(ByVal Session As ISmSession, ByVal ParamArray Args() As String) As Integer
        Return Created(Run(Session, New String() {"add"}.Concat(Args).ToArray()))
    End Function

    Public Function Link(ByVal Session As ISmSession, ByVal LinkClass As String, ByVal Class1 As String, ByVal Id1 As Integer,
                         ByVal Class2 As String, ByVal Id2 As Integer, ByVal ParamArray Args() As String) As Integer
        Return Created(Run(Session, New String() {"link", LinkClass, Class1, CStr(Id1), Class2, CStr(Id2)}.Concat(Args).ToArray()))
    End Function

    Public Function Rows(ByVal Session As ISmSession, ByVal Statement As String) As SmRecordList
        Dim query As ISmSimpleQuery = Session.ObjectStore.NewSimpleQuery()
        query.SelectStatement = Statement
        query.Run()
        Return query.QueryResult
    End Function

    Public Sub Exec(ByVal Session As ISmSession, ByVal Statement As String)
        Assert.Equal(DatabaseOperationResultEnum.DBOperationsSuccess, Session.DatabaseConnection.ExecSQL3(Statement))
    End Sub

    ' A column of a PMS object (tn_pms).
    Public Function Pms(ByVal Session As ISmSession, ByVal ObjectId As Integer, ByVal Column As String) As Object
        Return Rows(Session, "select " & Column & " from tn_pms where object_id = " & ObjectId).Value(Column, 0)
    End Function

    ''' <summary>
    ''' A schedule (project 5) with phase P (WBS 01, weight 100) over tasks T1 (weight 60) and T2
    ''' (weight 40): ids S, P, T1, T2.
    ''' </summary>
    Public Function Tree(ByVal Session As ISmSession) As Integer()
        Dim s As Integer = Add(Session, "Schedule", "TDM_DESCRIPTION=Plan", "CN_PROJECT_ID=5")
        Dim p As Integer = Add(Session, "Task", "CN_WBS_CODE=01", "CN_WEIGHT=100", "CN_PROJECT_ID=5")
        Dim t1 As Integer = Add(Session, "Task", "CN_WBS_CODE=0101", "CN_WEIGHT=60", "CN_PROJECT_ID=5", "CN_BUDGET=1000",
                                "CN_PLAN_START=2026-01-05", "CN_PLAN_END=2026-01-09")
        Dim t2 As Integer = Add(Session, "Task", "CN_WBS_CODE=0102", "CN_WEIGHT=40", "CN_PROJECT_ID=5", "CN_BUDGET=500",
                                "CN_PLAN_START=2026-01-12", "CN_PLAN_END=2026-01-16", "CN_PROGRESS=100", "CN_COST=200",
                                "CN_RESULT_START=2026-01-12", "CN_RESULT_END=2026-01-14")
        Link(Session, "PMS Tree", "Schedule", s, "Task", p)
        Link(Session, "PMS Tree", "Task", p, "Task", t1)
        Link(Session, "PMS Tree", "Task", p, "Task", t2)
        Return {s, p, t1, t2}
    End Function
End Module
