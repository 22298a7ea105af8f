Imports Xunit

''' <summary>
''' The FMEA element's description and risk priority numbers.
''' </summary>
Public Class FmeaTests

    ' 8 x 5 x 3 = 120; a revised occurrence of 0 makes the revised RPN 0.
    <Fact>
    Public Sub Before_Add_FMEAElement_Describes_And_Rates_The_Element()
        Dim session = NewSession()
        Dim mode As Integer = Add(session, "Failure Mode", "TDM_DESCRIPTION=Leak")
        Dim cause As Integer = Add(session, "Failure Cause", "TDM_DESCRIPTION=Wear")
        ' The description joins the function, the failure mode's description and the failure
        ' cause's description with dashes. The mode and cause are found through the ids of the two
        ' rows added just above.
        Dim element As Integer = Created(Run(session, "add", "FMEA Element", "CN_FUNCTION=Pump", "CN_FAILURE_MODE=" & mode, "CN_FAILURE_CAUSE=" & cause,
                                             "CN_SEV=8", "CN_OCC=5", "CN_DET=3", "CN_REV_SEV=2", "CN_REV_OCC=0", "CN_REV_DET=3", "--before=Before_Add_FMEAElement"))
        Dim row = Rows(session, "select tdm_description, cn_rpn, cn_rev_rpn from tn_fmea_element where object_id = " & element)
        ' The order Pump, Leak, Wear shows the order of the three parts.
        Assert.Equal("Pump-Leak-Wear", row.Value("tdm_description", 0))
        Assert.Equal(120, row.Value("cn_rpn", 0))
        Assert.Equal(0, row.Value("cn_rev_rpn", 0))
    End Sub

    ' From the stored element and the values the update brings; with no failure cause,
    ' neither it nor its dash is there.
    <Fact>
    Public Sub Before_Update_FMEAElement_Describes_And_Rates_The_Stored_Element()
        Dim session = NewSession()
        Dim mode As Integer = Add(session, "Failure Mode", "TDM_DESCRIPTION=Crack")
        Dim element As Integer = Add(session, "FMEA Element", "CN_FUNCTION=Valve", "CN_FAILURE_MODE=" & mode,
                                     "CN_SEV=4", "CN_OCC=2", "CN_DET=5", "CN_REV_SEV=1", "CN_REV_OCC=2", "CN_REV_DET=2")
        ' The update brings only CN_RPN=0, yet the hook recomputes from the stored ratings. That
        ' gives 4 x 2 x 5 = 40, and the revised RPN 1 x 2 x 2 = 4.
        Run(session, "update", "FMEA Element", CStr(element), "CN_RPN=0", "--before=Before_Update_FMEAElement")
        Dim row = Rows(session, "select tdm_description, cn_rpn, cn_rev_rpn from tn_fmea_element where object_id = " & element)
        Assert.Equal("Valve-Crack", row.Value("tdm_description", 0))
        Assert.Equal(40, row.Value("cn_rpn", 0))
        Assert.Equal(4, row.Value("cn_rev_rpn", 0))
        ' Values brought by the update win over stored ones. The new function renames the
        ' description, and CN_OCC 3 gives 4 x 3 x 5 = 60.
        Run(session, "update", "FMEA Element", CStr(element), "CN_FUNCTION=Gate", "CN_OCC=3", "--before=Before_Update_FMEAElement")
        row = Rows(session, "select tdm_description, cn_rpn from tn_fmea_element where object_id = " & element)
        Assert.Equal("Gate-Crack", row.Value("tdm_description", 0))
        Assert.Equal(60, row.Value("cn_rpn", 0))
    End Sub

End Class
