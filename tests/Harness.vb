Imports System.Collections.Concurrent
Imports System.IO
Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Threading

''' <summary>
''' Runs each test on one UI thread, pumps its messages, writes the stand-in board's file and
''' answers the message boxes that the programs show, keeping their text.
''' </summary>
Public Module Harness
#Region "Variables"
    Private ReadOnly Work As New BlockingCollection(Of Action)
    Private UiThread As Thread
    Private Closer As System.Windows.Forms.Timer

    ''' <summary>
    ''' The text of each message box closed during the current test.
    ''' </summary>
    Public ReadOnly Messages As New List(Of String)

    Private ReadOnly BoardFile As String = Path.Combine(Path.GetTempPath(), "usb3-tests-board.txt")
    Private Const DEFAULT_BOARD As String = "present=1|mode=application|product=0001|fx3=1.12|fpga=35|status=2|" &
        "width=1920|height=1080|rate=6000|locked=1|edid=4|hdmi=1"
    Private Const DEFAULT_FORMATS As String = "format=YUY2 1920x1080 5-60|format=RGB24 1280x720 5-30"
    Private Const ALL As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic
#End Region

#Region "UI thread"
    ''' <summary>
    ''' Runs the body on the UI thread with the default board, then closes every form it left open.
    ''' </summary>
    Public Sub OnUi(ByVal body As Action)
        SyncLock Work
            If UiThread Is Nothing Then
                UiThread = New Thread(Sub()
                                          For Each Item As Action In Work.GetConsumingEnumerable()
                                              Item()
                                          Next
                                      End Sub) With {.IsBackground = True}
                UiThread.SetApartmentState(ApartmentState.STA)
                UiThread.Start()
            End If
        End SyncLock
        Dim Failure As Exception = Nothing
        Dim Done As New ManualResetEventSlim
        Work.Add(Sub()
                     Try
                         If Closer Is Nothing Then
                             Closer = New System.Windows.Forms.Timer With {.Interval = 100}
                             AddHandler Closer.Tick, AddressOf CloseDialogs
                             Closer.Start()
                         End If
                         Messages.Clear()
                         SetBoard()
                         body()
                     Catch ex As Exception
                         Failure = ex
                     Finally
                         For Each Open As Form In Application.OpenForms.Cast(Of Form).ToList()
                             Open.Close()
                             Open.Dispose()
                         Next
                         Done.Set()
                     End Try
                 End Sub)
        If Not Done.Wait(TimeSpan.FromMinutes(2)) Then Throw New TimeoutException("The UI thread did not return.")
        If Failure IsNot Nothing Then ExceptionDispatchInfo.Capture(Failure).Throw()
    End Sub

    ''' <summary>
    ''' Closes each modal form (message boxes, dialogs) and keeps its text.
    ''' </summary>
    Private Sub CloseDialogs(ByVal sender As Object, ByVal e As EventArgs)
        For Each Open As Form In Application.OpenForms.Cast(Of Form).ToList()
            If Open.Modal Then
                Dim Text As FieldInfo = Open.GetType().GetField("msgbox_text", ALL)
                Messages.Add(If(Text Is Nothing, Open.Text, CStr(Text.GetValue(Open))))
                Open.Close()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Handles the UI thread's messages for the given time.
    ''' </summary>
    Public Sub Pump(ByVal milliseconds As Integer)
        Dim Until As Date = Now.AddMilliseconds(milliseconds)
        Do
            Application.DoEvents()
            Thread.Sleep(10)
        Loop While Now < Until
    End Sub

    ''' <summary>
    ''' Pumps messages until the condition holds or the time is over; returns the condition.
    ''' </summary>
    Public Function WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal milliseconds As Integer = 5000) As Boolean
        Dim Until As Date = Now.AddMilliseconds(milliseconds)
        Do Until condition()
            If Now > Until Then Return False
            Pump(20)
        Loop
        Return True
    End Function
#End Region

#Region "Board"
    ''' <summary>
    ''' Writes the board file: the default board, then the given key=value lines (a later line wins;
    ''' format lines replace the default formats).
    ''' </summary>
    Public Sub SetBoard(ByVal ParamArray lines() As String)
        Dim Text As New List(Of String)(DEFAULT_BOARD.Split("|"c))
        If Not lines.Any(Function(l) l.StartsWith("format=")) Then Text.AddRange(DEFAULT_FORMATS.Split("|"c))
        Text.AddRange(lines)
        File.WriteAllLines(BoardFile & ".new", Text)
        File.Copy(BoardFile & ".new", BoardFile, True)
        Environment.SetEnvironmentVariable("USB3_BOARD_FILE", BoardFile)
    End Sub
#End Region

#Region "Reflection"
    ''' <summary>
    ''' Calls a method of the object, whatever its access, choosing the overload by argument count.
    ''' ByRef arguments come back in args.
    ''' </summary>
    Public Function Invoke(ByVal target As Object, ByVal name As String, ByVal ParamArray args() As Object) As Object
        Dim Method As MethodInfo = target.GetType().GetMethods(ALL).First(
            Function(m) m.Name = name AndAlso m.GetParameters().Length = args.Length)
        Try
            Return Method.Invoke(target, args)
        Catch ex As TargetInvocationException
            ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Calls a timer's or control's event handler of the form.
    ''' </summary>
    Public Sub Fire(ByVal form As Form, ByVal handler As String)
        Invoke(form, handler, form, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Reads a field of the object, whatever its access.
    ''' </summary>
    Public Function FieldOf(ByVal target As Object, ByVal name As String) As Object
        Return target.GetType().GetField(name, ALL).GetValue(target)
    End Function

    ''' <summary>
    ''' Writes a field of the object, whatever its access.
    ''' </summary>
    Public Sub SetField(ByVal target As Object, ByVal name As String, ByVal value As Object)
        target.GetType().GetField(name, ALL).SetValue(target, value)
    End Sub
#End Region

End Module
