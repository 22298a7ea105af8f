Imports Xunit

''' <summary>
''' Each hook run through the host program on rows the test made.
''' </summary>
Public Class HookTests

    <Fact>
    Public Sub Before_Add_PMS_Marks_The_Add_And_Derives_The_Cost()
        Dim session = NewSession()
        ' Seeded so the test can see the hook clear it.
        session.GlobalData.Value("LAST_OPER_PAR_OBJECTID") = "17"
        ' A schedule is a root add, and its cost is labour 300 plus additional 50.
        Dim s As Integer = Created(Run(session, "add", "Schedule", "CN_LABOR_COST=300", "CN_ADDITIONAL_COST=50", "--before=Before_Add_PMS"))
        Assert.Equal("ADD_SCHEDULE_ROOT", session.GlobalData.Value("LAST_OPER_NAME"))
        Assert.Equal("", session.GlobalData.Value("LAST_OPER_PAR_OBJECTID"))
        Assert.Equal(350D, Pms(session, s, "cn_cost"))
        ' A task add is marked ADD_SCHEDULE. With no labour cost given, its cost is the additional
        ' 70 alone.
        Dim t As Integer = Created(Run(session, "add", "Task", "CN_ADDITIONAL_COST=70", "--before=Before_Add_PMS"))
        Assert.Equal("ADD_SCHEDULE", session.GlobalData.Value("LAST_OPER_NAME"))
        Assert.Equal(70D, Pms(session, t, "cn_cost"))
    End Sub

    <Fact>
    Public Sub After_Add_PMS_Keeps_The_Added_Object()
        Dim session = NewSession()
        ' The hook stores the class id (11 for a task) and the new object's id in the session's
        ' global data.
        Dim t As Integer = Created(Run(session, "add", "Task", "--after=After_Add_PMS"))
        Assert.Equal(11, CInt(session.GlobalData.Value("LAST_OPER_CLASSID")))
        Assert.Equal(t, CInt(session.GlobalData.Value("LAST_OPER_OBJECTID")))
    End Sub

    ' Ten working days; labour = 5 result days x 50 (stored progress) x 80 x 300 / 10000.
    <Fact>
    Public Sub Before_Update_PMS_Computes_Term_And_Costs_Of_A_Task()
        Dim session = NewSession()
        ' The stored labour cost of 999 only shows that the hook replaces it. Progress 50 is read
        ' from the stored task, since the update does not bring it.
        Dim t As Integer = Add(session, "Task", "CN_PROGRESS=50", "CN_LABOR_COST=999")
        ' The task's own id doubles as the user's id, with a daily rate of 300.
        Exec(session, "insert into users (object_id, login, cn_daily_rate) values (" & t & ", 'user" & t & "', 300)")
        ' Assigns that user to the task with the 80 that enters the labour formula.
        Exec(session, "insert into pms_taskuser values (" & t & ", " & t & ", 80, 0)")
        ' Plan 5 to 16 January gives a term of 10 working days. Result 5 to 9 January gives the 5
        ' result days of the labour formula, which yields 600.
        Run(session, "update", "Task", CStr(t), "CN_PLAN_START=2026-01-05", "CN_PLAN_END=2026-01-16", "CN_RESULT_START=2026-01-05",
            "CN_RESULT_END=2026-01-09", "CN_ADDITIONAL_COST=150", "--before=Before_Update_PMS")
        Assert.Equal(10D, Pms(session, t, "cn_term"))
        Assert.Equal(600D, Pms(session, t, "cn_labor_cost"))
        ' The cost is labour 600 plus additional 150.
        Assert.Equal(750D, Pms(session, t, "cn_cost"))
    End Sub

    <Fact>
    Public Sub Before_Update_PMS_Refuses_A_Start_After_Its_End()
        Dim session = NewSession()
        ' The stored plan runs 5 to 9 January, so moving the start to 12 January passes the stored
        ' end.
        Dim t As Integer = Add(session, "Task", "CN_PLAN_START=2026-01-05", "CN_PLAN_END=2026-01-09")
        ' The end missing from the update comes from the stored task.
        Assert.Contains("error: End date can't be earlier than start date", Run(session, "update", "Task", CStr(t), "CN_PLAN_START=2026-01-12", "--before=Before_Update_PMS"))
        ' A refusal ends the run with exit code 1.
        Assert.Equal(1, LastCode)
        ' Here both result dates come with the update, the end a day before the start.
        Assert.Contains("error: End date can't be earlier than start date",
                        Run(session, "update", "Task", CStr(t), "CN_RESULT_START=2026-01-08", "CN_RESULT_END=2026-01-07", "--before=Before_Update_PMS"))
        ' Neither refused update was saved: the plan start is unchanged and the result end is
        ' still null.
        Assert.Equal(#1/5/2026#, Pms(session, t, "cn_plan_start"))
        Assert.Equal(DBNull.Value, Pms(session, t, "cn_result_end"))
        ' A started task whose result end is still unset is not refused.
        Run(session, "update", "Task", CStr(t), "CN_RESULT_START=2026-01-08", "--before=Before_Update_PMS")
        Assert.Equal(0, LastCode)
    End Sub

    ' T1 at 50 % and T2 at 100 % give 60 x 50 % + 40 x 100 % = 70 % on P and on the schedule.
    <Fact>
    Public Sub After_Update_Task_Rolls_Up_To_Every_Ancestor()
        Dim session = NewSession()
        Dim ids() As Integer = Tree(session)
        ' A task linked to the schedule by PMS Dependent Of must take the same rolled-up values as
        ' the ancestors.
        Dim dependent As Integer = Add(session, "Task")
        Link(session, "PMS Dependent Of", "Task", dependent, "Schedule", ids(0))
        ' Only T1 changes, and the roll-up runs from it up through P to the schedule.
        Run(session, "update", "Task", CStr(ids(2)), "CN_PROGRESS=50", "CN_COST=300", "CN_RESULT_START=2026-01-05", "CN_RESULT_END=2026-01-08",
            "--after=After_Update_Task")
        Assert.Equal(0, LastCode)
        ' The schedule, P and the dependent task are all checked against the same values.
        For Each id As Integer In {ids(0), ids(1), dependent}
            Dim row = Rows(session, "select cn_progress, cn_cost, cn_term, cn_result_start, cn_result_end from tn_pms where object_id = " & id)
            Assert.Equal(70D, row.Value("cn_progress", 0))
            ' The ancestors' result end of 14 January is later than T1's 8 January, so it comes
            ' from the other task, not from T1.
            Assert.Equal(500D, row.Value("cn_cost", 0))
            Assert.Equal(10D, row.Value("cn_term", 0))
            Assert.Equal(#1/5/2026#, row.Value("cn_result_start", 0))
            Assert.Equal(#1/14/2026#, row.Value("cn_result_end", 0))
        Next
        ' Budget and plan end are checked on the schedule only.
        Assert.Equal(1500D, Pms(session, ids(0), "cn_budget"))
        Assert.Equal(#1/16/2026#, Pms(session, ids(0), "cn_plan_end"))
        ' P has WBS code 01, so its dates fill the schedule's pl phase columns: plan start and
        ' result end.
        Dim phase = Rows(session, "select cn_plan_pl_s, cn_actual_pl_e from tn_schedule where object_id = " & ids(0))
        Assert.Equal(#1/5/2026#, phase.Value("cn_plan_pl_s", 0))
        Assert.Equal(#1/14/2026#, phase.Value("cn_actual_pl_e", 0))
        ' No working rows may stay behind for this session in tn_pms_imp or pms_expand. The sum of
        ' two count(*) values reads back as a Long, hence 0L.
        Assert.Equal(0L, Rows(session, "select (select count(*) from tn_pms_imp where session_name = '" & session.SessionName & "')" &
                                       " + (select count(*) from pms_expand where session_name = '" & session.SessionName & "') as n").Value("n", 0))
    End Sub

    ' A phase right under the schedule is itself the phase whose columns the schedule takes.
    <Fact>
    Public Sub After_Update_Task_Of_A_Phase_Fills_The_Schedules_Phase_Columns()
        Dim session = NewSession()
        Dim ids() As Integer = Tree(session)
        ' With code 02, P's new plan start fills the schedule's cd column instead.
        Run(session, "update", "Task", CStr(ids(1)), "CN_WBS_CODE=02", "CN_PLAN_START=2026-02-02", "--after=After_Update_Task")
        Assert.Equal(0, LastCode)
        Assert.Equal(#2/2/2026#, Rows(session, "select cn_plan_cd_s from tn_schedule where object_id = " & ids(0)).Value("cn_plan_cd_s", 0))
        ' A code outside 1 to 6 fills no phase columns; the dependent objects still take the cost.
        Dim dependent As Integer = Add(session, "Task")
        Link(session, "PMS Dependent Of", "Task", dependent, "Schedule", ids(0))
        ' Code 07 fills no phase column, yet the cost of 200 still reaches the dependent task.
        Run(session, "update", "Task", CStr(ids(1)), "CN_WBS_CODE=07", "CN_COST=200", "--after=After_Update_Task")
        Assert.Equal(200D, Pms(session, dependent, "cn_cost"))
    End Sub

    <Fact>
    Public Sub Instead_Delete_PMS_Removes_A_Schedule_With_Its_Subtree()
        Dim session = NewSession()
        Dim ids() As Integer = Tree(session)
        ' Assignment and precedence rows on the tree's tasks must be removed along with them.
        Exec(session, "insert into pms_taskuser values (" & ids(2) & ", 1, 100, 0)")
        Exec(session, "insert into pms_prectask values (" & ids(3) & ", " & ids(2) & ")")
        Dim alone As Integer = Add(session, "Task")
        ' Deleting the schedule takes its whole subtree, while the lone task is deleted by itself.
        Run(session, "delete", "Schedule", CStr(ids(0)), "--instead=Instead_Delete_PMS")
        Run(session, "delete", "Task", CStr(alone), "--instead=Instead_Delete_PMS")
        Dim list As String = String.Join(",", ids) & "," & alone
        ' Every count must be zero: objects, tree links on either side, assignments, precedences
        ' and this session's pms_expand rows.
        Assert.Equal(0L, Rows(session, "select (select count(*) from tn_pms where object_id in (" & list & "))" &
                                       " + (select count(*) from tn_task where object_id in (" & list & "))" &
                                       " + (select count(*) from pms_tree where object_id1 in (" & list & ") or object_id2 in (" & list & "))" &
                                       " + (select count(*) from pms_taskuser where cn_task_id in (" & list & "))" &
                                       " + (select count(*) from pms_prectask where cn_task_id in (" & list & "))" &
                                       " + (select count(*) from pms_expand where session_name = '" & session.SessionName & "') as n").Value("n", 0))
    End Sub

    <Fact>
    Public Sub Before_Lifecycle_PMS_Refuses_All_But_The_Latest_Revision()
        Dim session = NewSession()
        ' A unique TDM_ID keeps this object's revisions apart from those of other runs.
        Dim first As Integer = Add(session, "Task", "TDM_ID=" & Guid.NewGuid().ToString("N"))
        ' Revising returns the id of the new, latest revision.
        Dim second As Integer = Created(Run(session, "revise", "Task", CStr(first)))
        Assert.Contains("error: Current object is not last revision", Run(session, "release", "Task", CStr(first), "--before=Before_Lifecycle_PMS"))
        ' The refused release leaves the first revision in state 0.
        Assert.Equal(0, Pms(session, first, "state"))
        Dim output As String = Run(session, "release", "Task", CStr(second), "--before=Before_Lifecycle_PMS")
        ' The allowed release reports the object's id and moves it to state 3, the state the
        ' Before_Add_PMSTree test refuses as Released.
        Assert.Contains("OBJECT_ID = " & second, output)
        Assert.Equal(3, Pms(session, second, "state"))
    End Sub

    <Fact>
    Public Sub After_LifeCycle_PMS_Copies_The_User_Assignments()
        Dim session = NewSession()
        Dim first As Integer = Add(session, "Task", "TDM_ID=" & Guid.NewGuid().ToString("N"))
        Exec(session, "insert into pms_taskuser values (" & first & ", 1, 70, 0)")
        ' The hook copies user 1's assignment to the new revision as one row with the same rate of
        ' 70.
        Dim second As Integer = Created(Run(session, "revise", "Task", CStr(first), "--after=After_LifeCycle_PMS"))
        Dim copied = Rows(session, "select cn_reluser_id, cn_prate from pms_taskuser where cn_task_id = " & second)
        Assert.Equal(1, copied.RecordCount)
        Assert.Equal(70D, copied.Value("cn_prate", 0))
    End Sub

    <Fact>
    Public Sub Before_Add_PMSTree_Refuses_Closed_Or_Unsynchronised_Parents()
        Dim session = NewSession()
        Dim child As Integer = Add(session, "Task")
        ' Each pair is a field set on the parent and a text the refusal must contain. A project id
        ' of -1 with the project name Apollo brings the refusal that names Apollo.
        For Each refusal In {("STATE=3", "Released"), ("STATE=4", "Obsoleted"), ("CN_PROJECT_ID=-1", "No project was retrieved related with Apollo.")}
            Dim parent As Integer = Add(session, "Task", refusal.Item1, "CN_PROJECT_NAME=Apollo")
            Assert.Contains(refusal.Item2, Run(session, "link", "PMS Tree", "Task", CStr(parent), "Task", CStr(child), "--before=Before_Add_PMSTree"))
            ' A refused link is not written.
            Assert.Equal(0, Rows(session, "select object_id from pms_tree where object_id1 = " & parent).RecordCount)
        Next
        ' A task added in this session (ADD_SCHEDULE) may be linked anywhere.
        Run(session, "add", "Task", "--before=Before_Add_PMS")
        Dim released As Integer = Add(session, "Task", "STATE=3")
        ' This parent is released in state 3 like the first refusal, yet the link is made because
        ' the session's last operation is now an add.
        Run(session, "link", "PMS Tree", "Task", CStr(released), "Task", CStr(child), "--before=Before_Add_PMSTree")
        Assert.Equal(1, Rows(session, "select object_id from pms_tree where object_id1 = " & released).RecordCount)
    End Sub

    <Fact>
    Public Sub After_Add_PMSTree_Joins_The_Child_To_Its_Parent()
        Dim session = NewSession()
        Dim ids() As Integer = Tree(session)
        Dim child As Integer = Add(session, "Task", "CN_COST=100", "CN_BUDGET=100")
        ' The child is first linked under two other tasks, and joining the schedule must remove
        ' those links.
        Dim others() As Integer = {Add(session, "Task"), Add(session, "Task")}
        For Each other As Integer In others
            Link(session, "PMS Tree", "Task", other, "Task", child)
        Next
        ' ids(0) is the schedule, and P already sits under it with code 01.
        Run(session, "link", "PMS Tree", "Schedule", CStr(ids(0)), "Task", CStr(child), "--after=After_Add_PMSTree")
        ' The schedule is no longer a leaf. The child points to it as its schedule, takes project
        ' id 5 and gets the next code, 02.
        Assert.Equal(False, Pms(session, ids(0), "cn_is_leaf"))
        Assert.Equal(ids(0), Pms(session, child, "cn_ref_pms_id"))
        Assert.Equal(5, Pms(session, child, "cn_project_id"))
        Assert.Equal("02", Pms(session, child, "cn_wbs_code"))
        Assert.Equal(0, Rows(session, "select object_id from pms_tree where object_id2 = " & child & " and object_id1 in (" & String.Join(",", others) & ")").RecordCount)
        ' The child's cost of 100 shows on the schedule after the join.
        Assert.Equal(100D, Pms(session, ids(0), "cn_cost"))
        ' Under P (01, over 0101 and 0102) the next code counts on from 02.
        Dim third As Integer = Add(session, "Task")
        ' P already has 0101 and 0102 below it, so a third child gets 0103.
        Run(session, "link", "PMS Tree", "Task", CStr(ids(1)), "Task", CStr(third), "--after=After_Add_PMSTree")
        Assert.Equal("0103", Pms(session, third, "cn_wbs_code"))
    End Sub

    ' The schedule is rebuilt from P, the parent of the removed link.
    <Fact>
    Public Sub Deleting_A_Tree_Link_Rolls_Up_From_Its_Parent()
        Dim session = NewSession()
        Dim ids() As Integer = Tree(session)
        Exec(session, "update tn_pms set cn_cost = 300 where object_id = " & ids(1))
        ' The tree link whose child is T2.
        Dim link As Integer = CInt(Rows(session, "select object_id from pms_tree where object_id2 = " & ids(3)).Value("object_id", 0))
        ' The before hook keeps the link's parent, P, in M1PAR_OBJECT_ID. Once the link is gone,
        ' the after hook rolls up from that parent.
        Run(session, "unlink", "PMS Tree", CStr(link), "--before=Before_Delete_PMSTree", "--after=After_Delete_PMSTree")
        Assert.Equal(CStr(ids(1)), session.GlobalData.Value("M1PAR_OBJECT_ID"))
        Assert.Equal(0, Rows(session, "select object_id from pms_tree where object_id = " & link).RecordCount)
        ' With T2 unlinked, the schedule's cost is P's 300, set directly above.
        Assert.Equal(300D, Pms(session, ids(0), "cn_cost"))
    End Sub

    ' T1 0 + 30 = 30, T2 100 + 30 capped at 100; P = 60 x 30 % + 40 x 100 % = 58.
    <Fact>
    Public Sub After_Release_Doc_Adds_Each_Link_Weight_To_Progress()
        Dim session = NewSession()
        Dim ids() As Integer = Tree(session)
        Dim doc As Integer = Add(session, "Document")
        ' Each link carries a weight of 30, which the release adds to its task's progress.
        Link(session, "PMS Document Relation", "Task", ids(2), "Document", doc, "CN_WEIGHT=30")
        Link(session, "PMS Document Relation", "Task", ids(3), "Document", doc, "CN_WEIGHT=30")
        Run(session, "release", "Document", CStr(doc), "--after=After_Release_Doc")
        Assert.Equal(0, LastCode)
        Assert.Equal(30D, Pms(session, ids(2), "cn_progress"))
        Assert.Equal(100D, Pms(session, ids(3), "cn_progress"))
        ' Progress added by a release also sets the task's result end to today.
        Assert.Equal(Today, CDate(Pms(session, ids(2), "cn_result_end")).Date)
        Assert.Equal(58D, Pms(session, ids(1), "cn_progress"))
        Dim unweighted As Integer = Add(session, "Document")
        Link(session, "PMS Document Relation", "Task", ids(2), "Document", unweighted)
        ' A link without CN_WEIGHT brings this error on release.
        Assert.Contains("error: Can't get Weight", Run(session, "release", "Document", CStr(unweighted), "--after=After_Release_Doc"))
    End Sub

    <Fact>
    Public Sub After_Update_Pjt_Renames_The_Projects_Schedule()
        Dim session = NewSession()
        Dim project As Integer = Add(session, "Project", "CN_PROJECT_NAME=Old")
        Dim s As Integer = Add(session, "Schedule", "TDM_DESCRIPTION=Old")
        Link(session, "PMS Project Relation", "Schedule", s, "Project", project)
        ' An update that leaves the project name alone also leaves the schedule's description
        ' alone.
        Run(session, "update", "Project", CStr(project), "TDM_ID=P1", "--after=After_Update_Pjt")
        Assert.Equal("Old", Pms(session, s, "tdm_description"))
        ' A new project name is copied to the description of the schedule linked through PMS
        ' Project Relation.
        Run(session, "update", "Project", CStr(project), "CN_PROJECT_NAME=Apollo", "--after=After_Update_Pjt")
        Assert.Equal("Apollo", Pms(session, s, "tdm_description"))
    End Sub

End Class
