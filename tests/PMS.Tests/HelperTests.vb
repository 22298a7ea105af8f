Imports PMSServerSideScript
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports Xunit

''' <summary>
''' The helper calls of the script library.
''' </summary>
Public Class HelperTests

    <Fact>
    Public Sub GetProjectSchedule2_Finds_The_Schedule_Of_A_Task()
        Dim session = NewSession()
        ' Tree gives the schedule first, then the objects under it. ids(2) is a task two levels
        ' below the schedule.
        Dim ids() As Integer = Tree(session)
        Dim schedule As ISmObject = Nothing
        ' The function returns 0 and sets schedule, through its ByRef argument, to the root
        ' reached from the task. 11 is the class id that Task objects carry, as the After_Add_PMS
        ' test shows.
        Assert.Equal(0, GetProjectSchedule2(session, session.ObjectStore.RetrieveObject(11, ids(2)), schedule))
        Assert.Equal(ids(0), schedule.ObjectId)
        ' A task that sits under no schedule gives 1, and the earlier result is not relied on
        ' afterwards.
        Assert.Equal(1, GetProjectSchedule2(session, session.ObjectStore.RetrieveObject(11, Add(session, "Task")), schedule))
        ' The search leaves no working rows for this session in tn_pms_imp.
        Assert.Equal(0, Rows(session, "select 1 from tn_pms_imp where session_name = '" & session.SessionName & "'").RecordCount)
    End Sub

    ' Monday 5 to Friday 16 January 2026 holds ten working days.
    <Fact>
    Public Sub GetDuration_And_GetEndDate_Count_Working_Days()
        Dim session = NewSession()
        Assert.Equal(10.0F, GetDuration(session, 0, #1/5/2026#, #1/16/2026#))
        ' The start day counts as the first of the five days, so a Monday start ends on the Friday
        ' of the same week.
        Assert.Equal(#1/9/2026#, GetEndDate(session, 0, #1/5/2026#, 5))
        ' From a Friday, the two days are that Friday and, past the weekend, Monday 12.
        Assert.Equal(#1/12/2026#, GetEndDate(session, 0, #1/9/2026#, 2))
        ' Under Oracle's default session date format too.
        Dim db As String = Environment.GetEnvironmentVariable("PMS_DB")
        ' Appends a server option to the connection string, falling back to a local default when
        ' PMS_DB is unset. The next session therefore reads and prints dates as DD-MON-YY.
        Environment.SetEnvironmentVariable("PMS_DB", If(db, "Host=localhost;Username=pms;Password=pms;Database=pms") & ";Options=-c orafce.nls_date_format=DD-MON-YY")
        Dim oracle = NewSession()
        ' The variable is restored at once, so only the session just made uses that date format.
        Environment.SetEnvironmentVariable("PMS_DB", db)
        ' The same counts must come out whatever the session's date format is.
        Assert.Equal(10.0F, GetDuration(oracle, 0, #1/5/2026#, #1/16/2026#))
        Assert.Equal(#1/9/2026#, GetEndDate(oracle, 0, #1/5/2026#, 5))
    End Sub

    <Fact>
    Public Sub GetLookupObjectIDFromDescription_Matches_Part_Of_The_Description()
        Dim session = NewSession()
        Exec(session, "create table if not exists lu_colour (object_id integer, value_order integer, description varchar(80))")
        Exec(session, "delete from lu_colour")
        Exec(session, "insert into lu_colour values (7, 1, 'Deep Red'), (8, 2, 'Blue')")
        ' The spaces around Red are trimmed before the partial match, and row 7 holds Deep Red.
        Assert.Equal(7, GetLookupObjectIDFromDescription(session, "lu_colour", " Red "))
    End Sub

    <Fact>
    Public Sub GetPMPLUser_Tells_Group_Membership()
        Dim session = NewSession()
        ' The new task's id only serves as a group id that no other test uses.
        Dim groupId As Integer = Add(session, "Task")
        Exec(session, "insert into auth_groups values (" & groupId & ", 'PM " & groupId & "')")
        Exec(session, "insert into user_group (usr_object_id, grp_object_id) values (1, " & groupId & ")")
        ' User 1 was put in the group just above; user 2 was not.
        Assert.True(GetPMPLUser(session, 1, "PM " & groupId))
        Assert.False(GetPMPLUser(session, 2, "PM " & groupId))
    End Sub

    <Fact>
    Public Sub CheckAuthorization_Allows_What_A_Group_May_Run()
        Dim session = NewSession()
        Dim task As ISmObject = session.ObjectStore.RetrieveObject(11, Add(session, "Task"))
        Exec(session, "insert into users (object_id, login) values (" & task.ObjectId & ", 'user" & task.ObjectId & "')")
        Dim user As New ISmSession("user" & task.ObjectId)
        ' Before joining any group, the user may not update the task.
        Assert.False(PMSServerSideScript.PMSServerSideScript.CheckAuthorization(user, task, "Update"))
        Exec(session, "insert into auth_groups values (" & task.ObjectId & ", 'Editors " & task.ObjectId & "')")
        Exec(session, "insert into user_group (usr_object_id, grp_object_id) values (" & task.ObjectId & ", " & task.ObjectId & ")")
        ' One rights row for the group on class 11 allows Update but still not Delete.
        Exec(session, "insert into sm_operation_rights values (2, " & task.ObjectId & ", 11)")
        Assert.True(PMSServerSideScript.PMSServerSideScript.CheckAuthorization(user, task, "Update"))
        Assert.False(PMSServerSideScript.PMSServerSideScript.CheckAuthorization(user, task, "Delete"))
    End Sub

    <Fact>
    Public Sub Date_Helpers_Drop_The_Time_Of_Day()
        ' D2S formats as year-month-day and drops the 13:45.
        Assert.Equal("2026-01-05", D2S(#1/5/2026 1:45:00 PM#))
        Assert.Equal(#1/5/2026#, S2D("2026-01-05"))
        ' A blank string gives Date.MinValue instead of failing.
        Assert.Equal(Date.MinValue, S2D(" "))
        Assert.Equal(#1/5/2026#, RefineDate(#1/5/2026 1:45:00 PM#))
    End Sub

End Class
