Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6

Friend Class oFmSim
    Inherits System.Windows.Forms.Form

#Region "Windows Form Designer generated code"
    Public Sub New()
        MyBase.New()
        If m_vb6FormDefInstance Is Nothing Then
            If m_InitializingDefInstance Then
                m_vb6FormDefInstance = Me
            Else
                Try
                    'For the start-up form, the first instance created is the default instance.
                    If System.Reflection.Assembly.GetExecutingAssembly.EntryPoint.DeclaringType Is Me.GetType Then
                        m_vb6FormDefInstance = Me
                    End If
                Catch
                End Try
            End If
        End If
        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub
#End Region

#Region "Upgrade Support"
    Private Shared m_vb6FormDefInstance As oFmSim
    Private Shared m_InitializingDefInstance As Boolean

    Public Shared Property DefInstance() As oFmSim
        Get
            If m_vb6FormDefInstance Is Nothing OrElse m_vb6FormDefInstance.IsDisposed Then
                m_InitializingDefInstance = True
                m_vb6FormDefInstance = New oFmSim()
                m_InitializingDefInstance = False
            End If
            DefInstance = m_vb6FormDefInstance
        End Get
        Set(ByVal Value As oFmSim)
            m_vb6FormDefInstance = Value
        End Set
    End Property
#End Region

    Private umSim As oMdDic.utSim
    Private umPlc As oMdDic.utPlc

    Private Const pi As Single = 3.14159

    Private rmTic As Single

    'Characteristics of the slab
    Private Const cgSlabThickness As Double = 4.5

    'Shear characteristics
    Private Const cgPlaten As Double = 17.5

    Private cRollAccRate As Single

    'Shear characteristics
    Private rRollSpeed As Single
    Private bRollFwd As Short
    Private bRollRev As Short
    Private bStopped As Short

    'Engine characteristics
    'Diesel
    Private iKState As Short
    'AC
    Private iMState As Short

    'Shear characteristics
    Private cNDrop As Single ' Bound at the head or tail end of the shear wher ethe photo cell ends (LWal) and the chute (No chop) begin
    Private cXDrop As Single
    'Hydraulic Cylinder characteristics
    Private cCrankRad As Single
    Private cMaxOpening As Single
    Private cBotStop As Single

    'Motor characteristics
    Private cMotTopSpeed As Single
    Private rMotSpeed As Single
    Private cMotAcc As Single
    Private cMotRatio As Single
    Private cMotDecelAngle As Single
    Private cMotStopAngle As Single

    Private blSeverReq As Short
    Private blSever As Short
    Private rOpening As Single
    Private bHcv002 As Short
    Private bHcv001 As Short
    Private bHcv003 As Short
    Private cSlowDown As Single
    Private bHead As Short

    Private cXPc(4) As Object
    '-------------------------------------------------------------------------------------------------------
    '                               Main
#Region "Main Function"

    <STAThread()> Public Shared Sub Main()
        System.Windows.Forms.Application.Run(New oFmSim)
    End Sub

#End Region

#Region "Initialization"
    Private Sub oFmSim_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

        ' GetProcessesByName includes this process, so an upper bound above zero means a second
        ' copy is already running. End stops the whole program, not just this form.
        If UBound(Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName)) > 0 Then
            MsgBox("The 8 inch shear simulator is already running.")
            Me.Close()
            End
        End If
        Text = Text & " - - - Rev " & VB6.Format(FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileMajorPart(), "0")
    End Sub

    Private Sub oPbApply_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles oPbApply.Click
        ' The data path is applied before the timer starts, so no tick reads or writes the shared
        ' state before init.
        mmLib.init(oTxFolder.Text)
        oTm.Enabled = True
    End Sub


    Private Sub oTm_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles oTm.Tick
        Static i As Short
        Static bInitDone As Short

        mmLib.GetSim(umSim)


        ' smInit runs on the first tick after GetSim, so its starting positions replace whatever
        ' that first read returned. It also sets rmTic before the slab and shear models use it.
        If Not bInitDone Then
            smInit()
            bInitDone = True
        End If

        oLbTabSpd.Text = Str(umSim.rTabSpdMea)
        oLbHead.Text = Str(umSim.uHead.rLft)
        oLbBody.Text = Str(umSim.uBody.rLft)
        oLbTail.Text = Str(umSim.uTail.rLft)
        For i = 1 To 4
            oLbPc(i).Text = " " & Microsoft.VisualBasic.Left(VB6.Format(umSim.bShrPho(i)), 1)
        Next i
        oLbShrSpd.Text = Str(umSim.rShrSpdMea)
        oLbShrAng.Text = Str(umSim.rShrAngMea)
        oLbTop.Text = Str(umSim.rShrTopY)
        oLbBot.Text = Str(umSim.rShrBotY)

        ' The PLC image is read after the feedback display and before both models, so they act on
        ' this tick's references and valve commands.
        mmLib.GetPlc(umPlc)

        'Copy reference speed and motor speed
        oLbTabSpdRef.Text = Str(umPlc.rTabSpdRef)
        oLbShrSpdRef.Text = Str(umPlc.rShrSpdRef)

        oLbHyd(1).Text = " " & Microsoft.VisualBasic.Left(VB6.Format(umPlc.bShrHcv001), 1)
        oLbHyd(2).Text = " " & Microsoft.VisualBasic.Left(VB6.Format(umPlc.bShrHcv002), 1)
        oLbHyd(3).Text = " " & Microsoft.VisualBasic.Left(VB6.Format(umPlc.bShrHcv003), 1)

        ' The slab runs before the shear, so clamp-down and cut decisions use the knife positions
        ' from the previous tick.
        smSimSlab()
        smSimShear()

        mmLib.SetSim(umSim)

    End Sub
    '--------------------------------------------------------------------------------------------------------
    '                               Initialization

    Private Sub smInit()
        ' Seconds per tick. With Interval 33, rmTic is 0.033 and cRollAccRate is 40 * 0.033 = 1.32
        ' per tick.
        rmTic = oTm.Interval / 1000
        'Shear characteristics
        cRollAccRate = 40 * rmTic

        'Hydraulic Cylinder characteristics
        cCrankRad = 9.5
        cMaxOpening = 16
        cBotStop = -0.5
        cSlowDown = 10

        'Photocell locations
        cXPc(1) = -125.0
        cXPc(2) = -18.0
        cXPc(3) = 18.0
        cXPc(4) = 125.0

        'Initial Conditions
        bStopped = -1

        'Knife initial position

        umSim.rShrTopY = cMaxOpening


        umSim.rShrBotY = cBotStop
        rOpening = cMaxOpening - cBotStop

        'Transfer Table position and speed
        cNDrop = -38
        cXDrop = 28

        'Head initial position
        umSim.uHead.rLft = -23
        umSim.uHead.rWid = 20
        umSim.uHead.bVis = False

        'Body initial position
        umSim.uBody.rLft = -550
        umSim.uBody.rWid = 375
        umSim.uBody.bVis = True

        'Tail initial position
        umSim.uTail.rLft = -125
        umSim.uTail.rWid = 15
        umSim.uTail.bVis = False


    End Sub

    '--------------------------------------------------------------------------------------------------------
    '                               Simulate the slab as it moves along the run in table
    Private Sub smSimSlab()
        Static iPc As Short
        Dim bClampDown As Short
        Static bWasClamped As Short
        Static bClamped As Short
        Static rTabSpdStep As Single

        ' The speed change per tick is limited to plus or minus cRollAccRate. For a reference of
        ' 100 from rest, the measured speed rises 1.32 per tick.
        rTabSpdStep = umPlc.rTabSpdRef - umSim.rTabSpdMea
        If (rTabSpdStep > cRollAccRate) Then
            rTabSpdStep = cRollAccRate
        ElseIf (rTabSpdStep < -cRollAccRate) Then
            rTabSpdStep = -cRollAccRate
        End If

        'Move the table surface based on fwd/rev signals and update slab position
        umSim.rTabSpdMea = umSim.rTabSpdMea + rTabSpdStep
        umSim.uBody.rLft = umSim.uBody.rLft + umSim.rTabSpdMea * rmTic
        If (umSim.uBody.rLft < -654) Then umSim.uBody.rLft = -654
        If (umSim.uBody.rLft > 354) Then umSim.uBody.rLft = 354

        'Check for photocell contact
        For iPc = 1 To 4
            ' A photocell is set while the body spans its x position, with a margin of 1 unit on
            ' each side.
            umSim.bShrPho(iPc) = ((umSim.uBody.rLft < (cXPc(iPc) + 1)) And ((umSim.uBody.rLft + umSim.uBody.rWid) > (cXPc(iPc) - 1)))
        Next iPc

        'Check for slab clamp-down and platen drop
        bWasClamped = bClamped
        ' bClamped is set while the knife gap is less than the slab thickness, and bClampDown is
        ' true only on the tick the gap first closes.
        bClamped = umSim.rShrTopY < (umSim.rShrBotY + cgSlabThickness)
        bClampDown = bClamped And (Not bWasClamped)

        If (bClampDown <> 0) Then
            ' Decide if slab might become head or scrap.  The decision at each end 
            ' is made when the trailing edge of the slab passes the point where the photocell
            ' goes clear.
            If (umSim.bShrPho(2) = False) Then
                ' Example: with rLft -30 and rWid 375, the tail becomes 30 wide at -30. The body
                ' becomes 345 wide starting at 0.
                If (umSim.uBody.rLft < (-0.5) And ((umSim.uBody.rWid + umSim.uBody.rLft) > 0)) Then
                    'The photocell just went clear and the slab starts to become scrap
                    umSim.uTail.rWid = -umSim.uBody.rLft
                    umSim.uTail.rLft = -umSim.uTail.rWid
                    umSim.uTail.rTop = cgSlabThickness
                    umSim.uTail.bVis = True

                    umSim.uBody.rWid = umSim.uBody.rWid - umSim.uTail.rWid
                    umSim.uBody.rLft = 0
                End If
            ElseIf ((umSim.uBody.rWid + umSim.uBody.rLft) > 0.5) Then
                ' The photocell just went clear and the slab starts to become a head
                umSim.uHead.rWid = umSim.uBody.rWid + umSim.uBody.rLft
                umSim.uHead.rLft = 0
                umSim.uHead.rTop = cgSlabThickness
                umSim.uHead.bVis = True
                umSim.uBody.rWid = -umSim.uBody.rLft
            End If
        End If

        'Check for contact of the slab with the nose drops
        ' The head collides with the nose drops
        If (umSim.uHead.rWid < 24) Then
            ' Pieces narrower than 24 fall 3 units per tick and stop once they are no higher than
            ' -100.
            If umSim.uHead.rTop > -100 Then umSim.uHead.rTop = umSim.uHead.rTop - 3
        End If

        ' The head collides with the shear knife
        If (umSim.uHead.rLft < cXDrop) And (umSim.uHead.rTop < (umSim.rShrBotY + cgSlabThickness)) Then
            umSim.uHead.rTop = umSim.rShrBotY + cgSlabThickness - 1
        End If

        ' The tail collides with the nose drops
        If (umSim.uTail.rWid < 24) Then
            If umSim.uTail.rTop > -100 Then
                umSim.uTail.rTop = umSim.uTail.rTop - 3

                'Fall on the cut point
                If umSim.uTail.rTop > umSim.rShrTopY Then umSim.uTail.rTop = umSim.rShrTopY


                'The tail collides with the cutoff platen
                If ((umSim.uTail.rLft + umSim.uTail.rWid) > cNDrop) And ((umSim.uTail.rTop - cgSlabThickness) < umSim.rShrTopY - cgPlaten) Then
                    umSim.uTail.rTop = umSim.rShrTopY - cgPlaten + cgSlabThickness + 1
                End If
            End If
        End If

        ' Do any compression after the cutting
        If ((umSim.uHead.rTop > 0) And (umSim.uBody.rLft + umSim.uBody.rWid) > umSim.uHead.rLft) Then umSim.uHead.rLft = umSim.uBody.rLft + umSim.uBody.rWid
        If ((umSim.uTail.rTop > 0) And (umSim.uTail.rLft > (umSim.uBody.rLft - umSim.uTail.rWid))) Then umSim.uTail.rLft = umSim.uBody.rLft - umSim.uTail.rWid
    End Sub
    '--------------------------------------------------------------------------------------------------------
    '                               Simulate shear saw
    Private Sub smSimShear()

        'Angular motion of the shear
        umSim.rShrSpdMea = umPlc.rShrSpdRef
        umSim.rShrAngMea = umSim.rShrAngMea + (umPlc.rShrSpdRef * rmTic)
        ' Wraps the crank angle into the range 0 to 2 * pi after each step.
        If umSim.rShrAngMea > 2.0 * pi Then
            umSim.rShrAngMea = umSim.rShrAngMea - (2.0 * pi)
        ElseIf umSim.rShrAngMea < 0 Then
            umSim.rShrAngMea = umSim.rShrAngMea + (2 * pi)
        End If


        ' A zero speed reference returns the crank to angle 0 at once.
        If umPlc.rShrSpdRef = 0 Then
            umSim.rShrAngMea = 0
        End If

        ' Example: at angle 0 the opening is 16 + 0.5 = 16.5. At angle pi it is 16.5 - 19 = -2.5.
        rOpening = cMaxOpening - cBotStop - (cCrankRad * (1 - System.Math.Cos(umSim.rShrAngMea)))

        'Position of the shear knife
        bHcv001 = umPlc.bShrHcv001
        bHcv002 = umPlc.bShrHcv002
        bHcv003 = umPlc.bShrHcv003


        ' Valve 001 makes the bottom knife follow the top, and 002 with 003 makes the top follow
        ' the bottom. With no valve on, the bottom rests on cBotStop.
        If bHcv001 Then umSim.rShrBotY = umSim.rShrTopY - rOpening
        If bHcv002 And bHcv003 Then umSim.rShrTopY = umSim.rShrBotY + rOpening
        If (Not bHcv001 And Not bHcv002 And Not bHcv003) Then
            umSim.rShrBotY = cBotStop
            umSim.rShrTopY = umSim.rShrBotY + rOpening
        End If
        If (Not bHcv001 And bHcv002 And Not bHcv003) Then
            If umSim.rShrBotY > cBotStop Then
                ' The bottom knife steps down by rmTic * cSlowDown (0.33) each tick until it
                ' reaches cBotStop.
                umSim.rShrBotY = umSim.rShrBotY - (rmTic * cSlowDown)
            Else
                umSim.rShrBotY = cBotStop
            End If
            umSim.rShrTopY = umSim.rShrBotY + rOpening
        End If
        ' After every valve case, the bottom knife is never below cBotStop and the gap is rebuilt
        ' from rOpening.
        If umSim.rShrBotY < cBotStop Then
            umSim.rShrBotY = cBotStop
            umSim.rShrTopY = umSim.rShrBotY + rOpening
        End If


    End Sub

#End Region
End Class
