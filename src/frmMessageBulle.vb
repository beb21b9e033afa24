' Shows a translucent, top-most message bubble with rounded corners that can glide to a screen
' point and fade in or out. Load sets the alpha, the rounded region and starts Timer1. Every later
' motion and fade happens in Timer1_Tick, driven by flags that BackGround_Move, GoUp and GoAway
' set. The current alpha is kept in iOpac and reapplied through SetOpacite. A finished fade-out
' closes the form, and closing clears AlreadyLoaded so a later Load repeats the setup.
Imports System.Drawing.Drawing2D

Public Class frmMessageBulle

    ''' <summary>
    ''' Keeps Load from repeating its setup while the form stays open.
    ''' </summary>
    Public AlreadyLoaded As Boolean = False
    ''' <summary>
    ''' Alpha from 0 to 255, used at load and as the ceiling of a fade-in.
    ''' </summary>
    Public OpaciteNominale As Integer = 230
    ''' <summary>
    ''' Current alpha, changed by 10 on each fading tick.
    ''' </summary>
    Dim iOpac As Integer = 230


    Private DoMove As Boolean = False
    Private DestinationX As Integer
    Private DestinationY As Integer
    Private MoveStep As Integer
    ''' <summary>
    ''' Within 30 pixels of the target on an axis, the step stays at MoveStep; farther away it grows
    ''' with the distance.
    ''' </summary>
    Private Const SpeedZone As Integer = 30
    Public Const DefaultSpeed As Integer = 3
    Public Const MaxSpeed As Integer = 20

    Private GoingAway As Boolean = False
    Private GoingUp As Boolean = False

    Public Sub SetOpacite(ByVal pVal As Integer)
        Dim iStyle As Integer = User32Wrappers.GetWindowLong(Me.Handle, User32Wrappers.GWL.ExStyle)
        ' Keeps the existing extended styles and adds Layered, which the alpha call below needs,
        ' and Transparent.
        iStyle = iStyle Or CInt(User32Wrappers.WS_EX.Transparent Or User32Wrappers.WS_EX.Layered)
        User32Wrappers.SetWindowLong(Me.Handle, User32Wrappers.GWL.ExStyle, CType(iStyle, User32Wrappers.WS_EX))
        ' The value is converted to a Byte, so it must stay within 0 to 255.
        User32Wrappers.SetLayeredWindowAttributes(Me.Handle, 0, CType(pVal, Byte), User32Wrappers.LWA.Alpha)
        iOpac = pVal
        'Je conserve les style d'origine pour ne pas pourrir l'aspect du form et je rajoute ceux à mon goût.
    End Sub


    Private Sub frmMessageBulle_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        Me.AlreadyLoaded = False
    End Sub

    Public Sub frmMessageBulle_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If AlreadyLoaded Then Exit Sub
        SetOpacite(Me.OpaciteNominale)
        Me.TopMost = True

        ' Rounded-rectangle region covering the whole form, with corners drawn by a 25-pixel
        ' ellipse.
        Dim hLogoMask As IntPtr = GDI32Wrappers.CreateRoundRectRgn(0, 0, Me.Width, Me.Height, 25, 25)

        ' Once given to the window, the region belongs to the system; it is deleted here only
        ' when the window refused it.
        If User32Wrappers.SetWindowRgn(Me.Handle, hLogoMask, True) = 0 Then
            GDI32Wrappers.DeleteObject(hLogoMask)
        End If

        ' Motion or fade flags set before this point take effect only once the timer runs.
        Timer1.Enabled = True
        AlreadyLoaded = True
    End Sub

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        If DoMove Then
            Dim dx As Integer = Math.Abs(Me.Left - DestinationX)
            Dim dy As Integer = Math.Abs(Me.Top - DestinationY)

            Dim mstpX As Integer = MoveStep
            Dim mstpY As Integer = MoveStep

            ' With MoveStep 3, a distance of 90 gives 3 * 90 / 30 = 9 pixels, and 300 would give
            ' 30, which is capped at MaxSpeed 20.
            If dx > SpeedZone Then mstpX = CInt(Math.Min(mstpX * (dx / SpeedZone), MaxSpeed))
            If dy > SpeedZone Then mstpY = CInt(Math.Min(mstpY * (dy / SpeedZone), MaxSpeed))

            If Me.Left < DestinationX Then
                If Me.Left < DestinationX + mstpX Then
                    Me.Left = Me.Left + mstpX
                Else
                    Me.Left = DestinationX
                End If
            End If

            If Me.Left > DestinationX Then
                If Me.Left > DestinationX + mstpX Then
                    Me.Left = Me.Left - mstpX
                Else
                    Me.Left = DestinationX
                End If
            End If

            If Me.Top < DestinationY Then
                If Me.Top < DestinationY + mstpY Then
                    Me.Top = Me.Top + mstpY
                Else
                    Me.Top = DestinationY
                End If
            End If

            If Me.Top > DestinationY Then
                If Me.Top > DestinationY + mstpY Then
                    Me.Top = Me.Top - mstpY
                Else
                    Me.Top = DestinationY
                End If
            End If

            ' Movement stops once both axes match the destination.
            If Me.Left = DestinationX And Me.Top = DestinationY Then
                DoMove = False
            End If
        End If

        ' From 230, the alpha drops by 10 per tick and the form closes on the 23rd tick, when it
        ' reaches 0, without applying that value.
        If GoingAway Then
            iOpac -= 10
            If iOpac <= 0 Then
                Me.Close()
            Else
                SetOpacite(iOpac)
            End If
        End If

        ' A fade-in is clamped to OpaciteNominale: 225 + 10 becomes 230, and the fade ends there.
        If GoingUp Then
            iOpac += 10
            If iOpac > OpaciteNominale Then
                iOpac = OpaciteNominale
                GoingUp = False
            End If
            SetOpacite(iOpac)
        End If

    End Sub

    Public Sub SetInfos(ByRef pStr As String)
        Me.Infos.Text = pStr
        Me.Refresh()
        ' DoEvents lets the new text paint at once, even while the caller keeps the UI thread
        ' busy.
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Public Function GetInfos() As String
        Return Me.Infos.Text
    End Function

    '******************************************************************
    Public Sub BackGround_Move(ByVal pNewX As Integer, ByVal pNewY As Integer, Optional ByVal pStep As Integer = DefaultSpeed)
        ' Only records the target; Timer1 performs the movement.
        DestinationX = pNewX
        DestinationY = pNewY
        MoveStep = pStep
        DoMove = True
    End Sub

    Public Sub GoAway()
        ' Each fade call clears the opposite flag, so a fade-in and a fade-out never run on the
        ' same tick.
        GoingUp = False
        GoingAway = True
    End Sub

    Public Sub GoUp()
        GoingAway = False
        GoingUp = True
    End Sub
End Class
