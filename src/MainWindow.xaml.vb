' Parses a polynomial typed by the user, searches its complex roots on a background task and shows
' them in the window. The Roots button starts a one-second DispatcherTimer that shows elapsed
' seconds and the root count, then awaits a task that calls FindRoots repeatedly until the degree
' reaches zero, a pass stops lowering it, or Escape sets the cancel flag. When the task ends, the
' elapsed time is stored and DisplayResult formats the roots with the rounding and sort choices.
' Those two controls re-run DisplayResult on a finished result.
Imports System.Numerics
Imports System.Threading.Timer
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading

''' <summary>
''' Interaction logic for MainWindow.xaml
''' </summary>


Public Class MainWindow

    Dim p As Polynomial
    ''' <summary>
    ''' Start time in ticks; the timer and the completion step subtract it from Now.Ticks.
    ''' </summary>
    Dim ts As Long
    Dim crf As ComplexBisectionRootFinder

    Dim sVar As String
    WithEvents tmr As New DispatcherTimer

    ''' <summary>
    ''' Root count as text, written by the worker and read by the timer; an empty string hides the
    ''' count line.
    ''' </summary>
    Dim sRoots As String
    ''' <summary>
    ''' Total search duration, set only after the task completes.
    ''' </summary>
    Dim ts2 As TimeSpan


    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Rounding and sort settings are pushed into crf before its roots are read, so ToString
    ''' reflects the current choices.
    ''' </summary>
    Sub DisplayResult()
        Dim sbTemp As New Text.StringBuilder
        sbTemp.Append("From polynomial " + vbCrLf + crf.initialPolynomial.ToString + vbCrLf + vbCrLf)

        ' Index 0 gives -1 (no rounding); index 3 sets crf.rounding to 2.
        Dim nRounding As Integer = cbRounding.SelectedIndex - 1 ' -1 means rounding was not requested
        crf.rounding = nRounding
        crf.bSort = Me.chkSort.IsChecked
        sbTemp.Append("Found Roots:" + vbCrLf)
        If crf.GetRoots.Length = 0 Then
            sbTemp.Append("No roots where found.")
        Else
            sbTemp.Append(crf.ToString)
        End If

        sbTemp.Append(vbCrLf)
        sbTemp.Append(Math.Round(ts2.TotalSeconds).ToString + " s")
        sbTemp.Append(vbCrLf)
        tbRoots.Text = sbTemp.ToString
    End Sub

    Private Sub tmr_Tick(sender As Object, e As EventArgs) Handles tmr.Tick

        tbRoots.Text = "Please, wait... "
        ' This local shadows the field, so ticking never alters the final duration shown.
        Dim ts2 As New TimeSpan(Now.Ticks - ts)

        tbRoots.Text += Math.Round((ts2.TotalSeconds)).ToString + vbCrLf
        If sRoots <> "" Then
            tbRoots.Text += sRoots + " roots found. (Press 'esc' to cancel.)"
        End If
    End Sub
    ''' <summary>
    ''' Runs on the worker thread and only stores the string; the timer tick puts it on screen.
    ''' </summary>
    Sub reportProgress(nRoots As String)
        sRoots = nRoots
    End Sub

    Private Sub MainWindow_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If (e.Key = Key.Escape) Then
            If crf IsNot Nothing Then
                crf.cancel = True
            End If
        End If
    End Sub

    Private Sub MainWindow_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        tblVersion.Text = "      Version: " + System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString
    End Sub

    Private Sub cbRounding_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cbRounding.SelectionChanged
        ' While a search runs (btnRoots disabled) the worker still changes crf; its end shows the
        ' current choices.
        If crf IsNot Nothing AndAlso btnRoots.IsEnabled Then
            If crf.roots.Count <> 0 Then
                DisplayResult()
            End If
        End If
    End Sub

    Private Sub chkSort_Checked(sender As Object, e As RoutedEventArgs) Handles chkSort.Checked, chkSort.Unchecked
        If crf IsNot Nothing AndAlso btnRoots.IsEnabled Then
            DisplayResult()
        End If
    End Sub

    ''' <summary>
    ''' Runs on the worker task. A pass that leaves crf.p at the same degree ends the loop, e.g.
    ''' degrees 5, 3, 3 stop after the third pass.
    ''' </summary>
    Sub FindAllRoots(p1 As Polynomial)

        Dim nOldDegree As Integer = crf.p.Degree

        Do While crf.p.Degree > 0 AndAlso Not crf.cancel
            crf.FindRoots()
            reportProgress(crf.roots.Count.ToString)

            If nOldDegree = crf.p.Degree Then
                Exit Do
            End If
            nOldDegree = crf.p.Degree
        Loop

    End Sub

    Private Async Sub btnRoots_Click(sender As Object, e As RoutedEventArgs) Handles btnRoots.Click

        btnRoots.IsEnabled = False
        Try
            ' if this is not set (or it is set to en), the decimal separator of the result would depend on the regional settings
            System.Globalization.CultureInfo.CurrentCulture = New System.Globalization.CultureInfo("en-US")

            sRoots = ""

            ts = Now.Ticks
            ' Escape does nothing until parsing creates the new finder.
            crf = Nothing
            tmr.Interval = New TimeSpan(0, 0, 1)
            tmr.Start()
            ' Errors from parsing or the search reach the Catch below, whose message replaces the
            ' output; Finally stops the timer either way.
            Await doComplexBisectionRootFinder()

        Catch ex As Exception
            tbRoots.Text = ex.Message
        Finally
            tmr.Stop()
            btnRoots.IsEnabled = True
        End Try
    End Sub

    Async Function doComplexBisectionRootFinder() As Task(Of ComplexBisectionRootFinder)
        Try
            Dim sExpression As String
            sExpression = tbPolynomial.Text

            Dim a1 As Action(Of Object) = AddressOf Me.FindAllRoots

            crf = ComplexBisectionRootFinder.ParseFromString(sExpression)

            ' Index 0 keeps the finder's own accuracy; an item that fails to parse falls back to
            ' 1e-300.
            If cbAccuracy.SelectedIndex > 0 Then
                If Not Double.TryParse(cbAccuracy.SelectedItem.Content, crf.accuracy) Then
                    crf.accuracy = 1.0E-300
                End If
            End If

            ' FindAllRoots works through crf, so crf must be assigned before the task starts.
            Dim t1 = New Task(a1, p)
            t1.Start()

            Await t1

            ' Measured after the await and before DisplayResult reads ts2.
            ts2 = New TimeSpan(Now.Ticks - ts)

            DisplayResult()

        Catch ex As Exception
            Throw
        End Try

        Return crf
    End Function


End Class
