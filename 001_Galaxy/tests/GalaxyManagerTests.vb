Imports Xunit
Imports Galaxy.GalaxyManager

<Collection("Panel")>
Public Class GalaxyManagerTests
    Private ReadOnly Panel As PanelFixture

    Public Sub New(ByVal Panel As PanelFixture)
        Me.Panel = Panel
    End Sub

    <Fact>
    Public Sub LoginIsAcceptedWithThePanelCodeOnly()
        Assert.True(Panel.Manager().LoginUser())
        Assert.True(Panel.Manager().OneTimeLoginUser())

        Dim wrong As GalaxyManager = Panel.Manager("111111")
        Assert.False(wrong.LoginUser())
        Assert.False(wrong.OneTimeLoginUser())
        ' Every command logs in first, so with a wrong code none is sent.
        Assert.False(wrong.ControlAllOutputs(True))
    End Sub

    <Fact>
    Public Sub VersionAndClockComeFromThePanel()
        Dim m As GalaxyManager = Panel.Manager()
        Assert.Equal("Panel stand-in 1.0", m.GetVersion())
        Assert.InRange(m.GetTimeDate(), Now.AddMinutes(-1), Now.AddMinutes(1))
    End Sub

    <Fact>
    Public Sub ZonesAreOmittedAndReadBackAtTheirPlace()
        Dim m As GalaxyManager = Panel.Manager()
        Assert.True(m.ControlZone(ZoneActions.Omit, 1018))
        Assert.True(m.ControlZone(ZoneActions.Omit, 3001))
        Assert.Equal(ZoneStates.Omitted, m.GetZoneState(1018))
        Assert.Equal(ZonePhysicalStates.Closed, m.GetZonePhysiscalState(1018))

        ' Zone 1018 is the 16th of the first block (the last bit of its second byte), 3001 the
        ' first of the second block.
        Dim first As String = m.GetZonesOmittedState1_256()
        Assert.Equal(256, first.Length)
        Assert.Equal(15, first.IndexOf("1"))
        Assert.Equal(-1, first.IndexOf("1", 16))
        Assert.StartsWith("10000000", m.GetZonesOmittedState257_512())

        ' Zone 0 stands for every zone.
        Assert.True(m.ControlZone(ZoneActions.UnOmit, 0))
        Assert.Equal(ZoneStates.UnOmitted, m.GetZoneState(1018))
    End Sub

    <Fact>
    Public Sub ZoneAndGroupNumbersOutsideThePanelAreNotSent()
        Dim m As GalaxyManager = Panel.Manager()
        Assert.True(m.VerifyZoneID(1001))
        Assert.True(m.VerifyZoneID(1158))
        Assert.True(m.VerifyZoneID(4158))
        Assert.False(m.VerifyZoneID(1160)) ' loop 16
        Assert.False(m.VerifyZoneID(1010)) ' detector 0
        Assert.False(m.VerifyZoneID(4159))

        Assert.False(m.ControlZone(ZoneActions.Omit, 1160))
        Assert.False(m.ControlGroup(GroupActions.Set, 33))
        ' Group 32 passes the check and is sent (this panel refuses it). The panel's lines come in
        ' order, so once it shows, the two before it would have shown too.
        Assert.False(m.ControlGroup(GroupActions.Set, 32))
        Assert.True(Panel.Got("CSA32*1"))
        Assert.False(Panel.Got("CSB1160"))
        Assert.False(Panel.Got("CSA33"))
    End Sub

    <Fact>
    Public Sub GroupsAreSetAndReadBack()
        Dim m As GalaxyManager = Panel.Manager()
        Assert.True(m.ControlGroup(GroupActions.Set, 2))
        Assert.Equal("01000000", m.GetAllGroupsArmState())
        Assert.Equal(GroupArmStates.Set_, m.GetGroupArmState(2))
        Assert.Equal("00000000", m.GetAllGroupsAlarmState())
        Assert.Equal("11111111", m.GetAllGroupsReadyState())

        Assert.True(m.ControlGroup(GroupActions.PartSet, 2))
        Assert.Equal(GroupArmStates.PartSet, m.GetGroupArmState(2))
        Assert.True(m.ControlGroup(GroupActions.UnSet, 2))
        Assert.Equal(GroupArmStates.Unset, m.GetGroupArmState(2))
    End Sub

    <Fact>
    Public Sub FreeQueriesReachThePanelWhole()
        ' The frame's header holds the length less one in hex: 11 characters and more too.
        Panel.Manager().SendFreeQuery("XZS1001*0123")
        Assert.True(Panel.Got("XZS1001*0123"))
    End Sub

    <Fact>
    Public Sub OutputsAreSwitchedTogether()
        Dim m As GalaxyManager = Panel.Manager()
        Assert.True(m.ControlAllOutputs(True))
        Assert.Equal(New String("1"c, 32), m.GetAllOutputsState())
        Assert.True(m.ControlAllOutputs(False))
        Assert.Equal(New String("0"c, 32), m.GetAllOutputsState())
    End Sub
End Class
