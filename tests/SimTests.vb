<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Each test drives the shown form as the program joins it: a folder in "path", Apply, the PLC
' image written into the folder, then the form's own tick.
Public Class SimTests
    Implements IDisposable

    Private ReadOnly msFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
    Private ReadOnly moForm As New oFmSim()
    ' An image that a test changes and writes back into the folder, where the next tick reads it.
    Private uSet As oMdDic.utSim

    Public Sub New()
        IO.Directory.CreateDirectory(msFolder)
        moForm.Show()
        moForm.oTxFolder.Text = msFolder
        moForm.oPbApply.PerformClick()
        ' The test ticks the form itself, one tick at a time.
        moForm.oTm.Enabled = False
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        moForm.Close()
        moForm.Dispose()
        IO.Directory.Delete(msFolder, True)
    End Sub

    Private Sub Tick(Optional ByVal iCount As Integer = 1)
        Dim oOnTick = GetType(Windows.Forms.Timer).GetMethod("OnTick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        For i = 1 To iCount
            oOnTick.Invoke(moForm.oTm, New Object() {EventArgs.Empty})
        Next
    End Sub

    Private Sub SetPlc(ByVal rTab As Single, ByVal rShr As Single, Optional ByVal b001 As Boolean = False, Optional ByVal b002 As Boolean = False, Optional ByVal b003 As Boolean = False)
        Dim uPlc As oMdDic.utPlc
        uPlc.rTabSpdRef = rTab
        uPlc.rShrSpdRef = rShr
        uPlc.bShrHcv001 = b001
        uPlc.bShrHcv002 = b002
        uPlc.bShrHcv003 = b003
        mmLib.PutRec(mmLib.csPlcFile, uPlc)
    End Sub

    Private Function Image() As oMdDic.utSim
        Dim uSim As New oMdDic.utSim
        Assert.True(IO.File.Exists(IO.Path.Combine(msFolder, mmLib.csSimFile)))
        mmLib.GetSim(uSim)
        Return uSim
    End Function


    <Fact>
    Public Sub ShownWindowCarriesTitleAndRevision()
        Assert.Equal("8 Inch Shear Simulator - - - Rev 1", moForm.Text)
    End Sub

    <Fact>
    Public Sub ApplyThenTickWritesTheImageIntoTheFolder()
        Tick()
        Dim uSim = Image()
        Assert.Equal(-550.0!, uSim.uBody.rLft)
        Assert.Equal(375.0!, uSim.uBody.rWid)
        Assert.Equal(16.0!, uSim.rShrTopY)
        Assert.Equal(-0.5!, uSim.rShrBotY)
        ' The first tick shows the knives where smInit starts them.
        Assert.Equal({" 16", "-.5"}, {moForm.oLbTop.Text, moForm.oLbBot.Text})
    End Sub

    <Fact>
    Public Sub PlcCommandsAreShown()
        SetPlc(100, 2, True, False, True)
        Tick()
        Assert.Equal("100", moForm.oLbTabSpdRef.Text.Trim())
        Assert.Equal("2", moForm.oLbShrSpdRef.Text.Trim())
        Assert.Equal({" T", " F", " T"}, {moForm.oLbHyd(1).Text, moForm.oLbHyd(2).Text, moForm.oLbHyd(3).Text})
    End Sub

    <Fact>
    Public Sub PlcImageNotYetWholeIsNotRead()
        SetPlc(100, 2)
        Tick()
        ' The PLC has created its file but not yet written the record.
        IO.File.WriteAllBytes(IO.Path.Combine(msFolder, mmLib.csPlcFile), New Byte(5) {})
        Tick()
        Assert.Equal("100", moForm.oLbTabSpdRef.Text.Trim())
    End Sub

    <Fact>
    Public Sub TableSpeedRampsAndMovesTheBody()
        SetPlc(100, 0)
        Tick(2)
        Dim uSim = Image()
        Assert.Equal(2.64!, uSim.rTabSpdMea, 4)
        Assert.Equal(-550 + (1.32 + 2.64) * 0.033, uSim.uBody.rLft, 3)
        ' Toward a lower reference the speed falls by at most 1.32 a tick as well.
        SetPlc(0, 0)
        Tick()
        Assert.Equal(1.32!, Image().rTabSpdMea, 4)
    End Sub

    <Fact>
    Public Sub BodyStaysOnTheTable()
        Tick()
        uSet = Image()
        uSet.uBody.rLft = 353.9!
        uSet.rTabSpdMea = 100
        mmLib.SetSim(uSet)
        SetPlc(100, 0)
        Tick()
        Assert.Equal(354.0!, Image().uBody.rLft)
        uSet = Image()
        uSet.uBody.rLft = -653.9!
        uSet.rTabSpdMea = -100
        mmLib.SetSim(uSet)
        SetPlc(-100, 0)
        Tick()
        Assert.Equal(-654.0!, Image().uBody.rLft)
    End Sub

    <Fact>
    Public Sub PhotocellsLightWhileTheBodySpansThem()
        Tick()
        ' The body from -124.5 to 125.5 covers all four, within the margin of 1 at each end.
        uSet = Image()
        uSet.uBody.rLft = -124.5!
        uSet.uBody.rWid = 250
        mmLib.SetSim(uSet)
        Tick()
        Assert.Equal({True, True, True, True}, Image().bShrPho.Skip(1))
        ' From -123.5 to 19.5, photocell 1 is beyond the margin; 3 is within it.
        uSet = Image()
        uSet.uBody.rLft = -123.5!
        uSet.uBody.rWid = 143
        mmLib.SetSim(uSet)
        Tick(2)
        Assert.Equal({False, True, True, False}, Image().bShrPho.Skip(1))
        Assert.Equal({" F", " T", " T", " F"}, {moForm.oLbPc(1).Text, moForm.oLbPc(2).Text, moForm.oLbPc(3).Text, moForm.oLbPc(4).Text})
    End Sub

    <Fact>
    Public Sub ShearCrankTurnsAndSetsTheOpening()
        SetPlc(0, 2)
        Tick(3)
        Dim uSim = Image()
        Dim rAng = 3 * 2 * 0.033
        Assert.Equal(rAng, uSim.rShrAngMea, 4)
        Assert.Equal(-0.5!, uSim.rShrBotY)
        Assert.Equal(-0.5 + 16.5 - 9.5 * (1 - Math.Cos(rAng)), uSim.rShrTopY, 4)
    End Sub

    <Fact>
    Public Sub CrankAngleWrapsAndResets()
        Tick()
        uSet = Image()
        uSet.rShrAngMea = 6.27!
        mmLib.SetSim(uSet)
        SetPlc(0, 2)
        Tick()
        Assert.Equal(6.27 + 0.066 - 2 * 3.14159, Image().rShrAngMea, 4)
        uSet = Image()
        uSet.rShrAngMea = 0.01!
        mmLib.SetSim(uSet)
        SetPlc(0, -2)
        Tick()
        Assert.Equal(0.01 - 0.066 + 2 * 3.14159, Image().rShrAngMea, 4)
        SetPlc(0, 0)
        Tick()
        Assert.Equal(0.0!, Image().rShrAngMea)
    End Sub

    <Fact>
    Public Sub ValvesChooseWhichKnifeFollows()
        Tick()
        ' At angle 0 the opening is 16.5.
        uSet = Image()
        uSet.rShrTopY = 20
        uSet.rShrBotY = 1
        mmLib.SetSim(uSet)
        SetPlc(0, 0, b001:=True)
        Tick()
        uSet = Image()
        Assert.Equal({20.0!, 3.5!}, {uSet.rShrTopY, uSet.rShrBotY})
        uSet.rShrBotY = 2
        mmLib.SetSim(uSet)
        SetPlc(0, 0, b002:=True, b003:=True)
        Tick()
        uSet = Image()
        Assert.Equal({18.5!, 2.0!}, {uSet.rShrTopY, uSet.rShrBotY})
        ' Valve 002 alone lowers the bottom knife 0.33 a tick, the top following it.
        SetPlc(0, 0, b002:=True)
        Tick()
        uSet = Image()
        Assert.Equal(1.67!, uSet.rShrBotY, 3)
        Assert.Equal(18.17!, uSet.rShrTopY, 3)
        ' The bottom knife never goes below its stop.
        uSet.rShrTopY = 10
        mmLib.SetSim(uSet)
        SetPlc(0, 0, b001:=True)
        Tick()
        uSet = Image()
        Assert.Equal({16.0!, -0.5!}, {uSet.rShrTopY, uSet.rShrBotY})
    End Sub

    ' The crank at pi with the knives closed: the gap first closes on the next tick.
    Private Sub CloseTheKnives(ByVal rBodyLft As Single)
        Tick()
        uSet = Image()
        uSet.uBody.rLft = rBodyLft
        uSet.rShrAngMea = 3.14159!
        uSet.rShrTopY = -3
        mmLib.SetSim(uSet)
        SetPlc(0, 0.001!)
        Tick()
    End Sub

    <Fact>
    Public Sub ClosingKnivesCutAHeadWhilePhotocell2IsCovered()
        CloseTheKnives(-100)
        Dim uSim = Image()
        Assert.Equal({0.0!, 275.0!, 4.5!}, {uSim.uHead.rLft, uSim.uHead.rWid, uSim.uHead.rTop})
        Assert.True(uSim.uHead.bVis)
        Assert.Equal({-100.0!, 100.0!}, {uSim.uBody.rLft, uSim.uBody.rWid})
        ' While the knives stay closed, nothing more is cut.
        Tick()
        Assert.Equal(100.0!, Image().uBody.rWid)
    End Sub

    <Fact>
    Public Sub ClosingKnivesCutATailWhilePhotocell2IsClear()
        CloseTheKnives(-10)
        Dim uSim = Image()
        ' The tail, narrower than 24, falls at once onto the top knife at -3, then 3 a tick.
        Assert.Equal({-10.0!, 10.0!, -3.0!}, {uSim.uTail.rLft, uSim.uTail.rWid, uSim.uTail.rTop})
        Assert.True(uSim.uTail.bVis)
        Assert.Equal({0.0!, 365.0!}, {uSim.uBody.rLft, uSim.uBody.rWid})
        Tick()
        Assert.Equal(-6.0!, Image().uTail.rTop)
    End Sub

    <Fact>
    Public Sub NoCutWithoutTheBodyAcrossTheShear()
        CloseTheKnives(-400)
        Dim uSim = Image()
        Assert.Equal({-400.0!, 375.0!}, {uSim.uBody.rLft, uSim.uBody.rWid})
        Assert.False(uSim.uHead.bVis Or uSim.uTail.bVis)
    End Sub

    <Fact>
    Public Sub LabelsShowThePublishedImage()
        SetPlc(100, 2, True)
        Tick(5)
        Dim uSim = Image()
        Tick()
        Assert.Equal(
            {Str(uSim.rTabSpdMea), Str(uSim.uHead.rLft), Str(uSim.uBody.rLft), Str(uSim.uTail.rLft), Str(uSim.rShrSpdMea), Str(uSim.rShrAngMea), Str(uSim.rShrTopY), Str(uSim.rShrBotY)},
            {moForm.oLbTabSpd.Text, moForm.oLbHead.Text, moForm.oLbBody.Text, moForm.oLbTail.Text, moForm.oLbShrSpd.Text, moForm.oLbShrAng.Text, moForm.oLbTop.Text, moForm.oLbBot.Text})
    End Sub

End Class
