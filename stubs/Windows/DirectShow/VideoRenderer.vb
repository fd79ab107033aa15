' Stand-in for DirectShow's video renderers (CLSID_Renderer, CLSID_RendererVMR9): each frame is
' converted to RGB at the size of the video window, a child control of the owner window, and drawn
' there; IQualProp tells what was really drawn. Also the video formats' layouts.
Imports System.Diagnostics
Imports System.Drawing
Imports System.Drawing.Imaging
Imports DirectShowLib

''' <summary>
''' Layouts of the subtypes: RGB24 (rows bottom-up), YUY2, UYVY, NV12, YV12, I420 (BT.601).
''' </summary>
Public Class VideoFormats
    Public Shared Function SubTypeGuid(ByVal subType As String) As Guid
        Return CType(GetType(MediaSubType).GetField(subType).GetValue(Nothing), Guid)
    End Function

    Public Shared Function BitCount(ByVal subType As String) As Integer
        Select Case subType
            Case "RGB24" : Return 24
            Case "YUY2", "UYVY" : Return 16
            Case Else : Return 12
        End Select
    End Function

    Public Shared Function ImageSize(ByVal subType As String, ByVal width As Integer, ByVal height As Integer) As Integer
        Return width * height * BitCount(subType) \ 8
    End Function

    ''' <summary>
    ''' A VideoInfo media type; its format block is CoTaskMem that the receiver frees.
    ''' </summary>
    Public Shared Function MediaTypeFor(ByVal subType As String, ByVal width As Integer, ByVal height As Integer, ByVal interval As Long) As AMMediaType
        Dim Header As New VideoInfoHeader
        Header.AvgTimePerFrame = interval
        Header.BmiHeader.Size = 40
        Header.BmiHeader.Width = width
        Header.BmiHeader.Height = height
        Header.BmiHeader.Planes = 1
        Header.BmiHeader.BitCount = CShort(BitCount(subType))
        Header.BmiHeader.Compression = If(subType = "RGB24", 0, BitConverter.ToInt32(SubTypeGuid(subType).ToByteArray(), 0))
        Header.BmiHeader.ImageSize = ImageSize(subType, width, height)
        Header.BitRate = CInt(Math.Min(Integer.MaxValue, Header.BmiHeader.ImageSize * 8L * 10000000L \ Math.Max(1, interval)))
        Dim Result As New AMMediaType
        Result.majorType = MediaType.Video
        Result.subType = SubTypeGuid(subType)
        Result.fixedSizeSamples = True
        Result.sampleSize = Header.BmiHeader.ImageSize
        Result.formatType = FormatType.VideoInfo
        Result.formatSize = Marshal.SizeOf(GetType(VideoInfoHeader))
        Result.formatPtr = Marshal.AllocCoTaskMem(Result.formatSize)
        Marshal.StructureToPtr(Header, Result.formatPtr, False)
        Return Result
    End Function

    ''' <summary>
    ''' The test picture: eight colour bars of period barsWidth over a grey ramp in the lowest quarter.
    ''' </summary>
    Private Shared Function Pattern(ByVal x As Integer, ByVal y As Integer, ByVal barsWidth As Integer, ByVal height As Integer) As Integer
        x = x Mod barsWidth
        If y >= height * 3 \ 4 Then
            Dim Grey As Integer = x * 255 \ barsWidth
            Return (Grey << 16) Or (Grey << 8) Or Grey
        End If
        Dim Bars() As Integer = {&HEBEBEB, &HEBEB10, &H10EBEB, &H10EB10, &HEB10EB, &HEB1010, &H1010EB, &H101010}
        Return Bars(x * 8 \ barsWidth)
    End Function

    ''' <summary>
    ''' The test picture in a subtype's layout.
    ''' </summary>
    Public Shared Function Encode(ByVal subType As String, ByVal width As Integer, ByVal height As Integer, ByVal barsWidth As Integer) As Byte()
        Dim Data As Byte() = New Byte(ImageSize(subType, width, height) - 1) {}
        Dim Area As Integer = width * height
        For Y As Integer = 0 To height - 1
            For X As Integer = 0 To width - 1
                Dim Rgb As Integer = Pattern(X, Y, barsWidth, height)
                Dim R As Integer = (Rgb >> 16) And 255, G As Integer = (Rgb >> 8) And 255, B As Integer = Rgb And 255
                Dim Luma As Byte = CByte(((66 * R + 129 * G + 25 * B + 128) >> 8) + 16)
                Dim U As Byte = CByte(((-38 * R - 74 * G + 112 * B + 128) >> 8) + 128)
                Dim V As Byte = CByte(((112 * R - 94 * G - 18 * B + 128) >> 8) + 128)
                Dim Even As Boolean = (X And 1) = 0 AndAlso (Y And 1) = 0
                Select Case subType
                    Case "RGB24"
                        Dim I As Integer = ((height - 1 - Y) * width + X) * 3
                        Data(I) = CByte(B) : Data(I + 1) = CByte(G) : Data(I + 2) = CByte(R)
                    Case "YUY2"
                        Data((Y * width + X) * 2) = Luma
                        Data((Y * width + X) * 2 + 1) = If((X And 1) = 0, U, V)
                    Case "UYVY"
                        Data((Y * width + X) * 2 + 1) = Luma
                        Data((Y * width + X) * 2) = If((X And 1) = 0, U, V)
                    Case "NV12"
                        Data(Y * width + X) = Luma
                        If Even Then
                            Data(Area + (Y \ 2) * width + X) = U
                            Data(Area + (Y \ 2) * width + X + 1) = V
                        End If
                    Case Else
                        Data(Y * width + X) = Luma
                        If Even Then
                            Dim First As Integer = Area + (Y \ 2) * (width \ 2) + X \ 2
                            Data(First) = If(subType = "I420", U, V)
                            Data(First + Area \ 4) = If(subType = "I420", V, U)
                        End If
                End Select
            Next
        Next
        Return Data
    End Function

    ''' <summary>
    ''' A frame converted to RGB and scaled (nearest pixel) to targetWidth x targetHeight.
    ''' </summary>
    Public Shared Function ToBitmap(ByVal type As StreamType, ByVal data As Byte(), ByVal targetWidth As Integer, ByVal targetHeight As Integer) As Bitmap
        Dim W As Integer = type.Width, H As Integer = type.Height, Area As Integer = W * H
        Dim Pixels As Integer() = New Integer(targetWidth * targetHeight - 1) {}
        Dim Columns As Integer() = New Integer(targetWidth - 1) {}
        For X As Integer = 0 To targetWidth - 1
            Columns(X) = CInt(CLng(X) * W \ targetWidth)
        Next
        For Ty As Integer = 0 To targetHeight - 1
            Dim Y As Integer = CInt(CLng(Ty) * H \ targetHeight)
            For Tx As Integer = 0 To targetWidth - 1
                Dim X As Integer = Columns(Tx)
                Dim Luma, U, V As Integer
                Select Case type.SubType
                    Case "RGB24"
                        Dim I As Integer = ((H - 1 - Y) * W + X) * 3
                        Pixels(Ty * targetWidth + Tx) = (CInt(data(I + 2)) << 16) Or (CInt(data(I + 1)) << 8) Or data(I)
                        Continue For
                    Case "YUY2"
                        Dim I As Integer = (Y * W + (X And Not 1)) * 2
                        Luma = data((Y * W + X) * 2) : U = data(I + 1) : V = data(I + 3)
                    Case "UYVY"
                        Dim I As Integer = (Y * W + (X And Not 1)) * 2
                        Luma = data((Y * W + X) * 2 + 1) : U = data(I) : V = data(I + 2)
                    Case "NV12"
                        Dim I As Integer = Area + (Y \ 2) * W + (X And Not 1)
                        Luma = data(Y * W + X) : U = data(I) : V = data(I + 1)
                    Case Else
                        Dim I As Integer = Area + (Y \ 2) * (W \ 2) + X \ 2
                        Luma = data(Y * W + X)
                        If type.SubType = "I420" Then
                            U = data(I) : V = data(I + Area \ 4)
                        Else
                            V = data(I) : U = data(I + Area \ 4)
                        End If
                End Select
                Dim C As Integer = 298 * (Luma - 16), D As Integer = U - 128, E As Integer = V - 128
                Dim R As Integer = Math.Min(255, Math.Max(0, (C + 409 * E + 128) >> 8))
                Dim G As Integer = Math.Min(255, Math.Max(0, (C - 100 * D - 208 * E + 128) >> 8))
                Dim B As Integer = Math.Min(255, Math.Max(0, (C + 516 * D + 128) >> 8))
                Pixels(Ty * targetWidth + Tx) = (R << 16) Or (G << 8) Or B
            Next
        Next
        Dim Result As New Bitmap(targetWidth, targetHeight, PixelFormat.Format32bppRgb)
        Dim Locked As BitmapData = Result.LockBits(New Rectangle(0, 0, targetWidth, targetHeight), ImageLockMode.WriteOnly, PixelFormat.Format32bppRgb)
        For Row As Integer = 0 To targetHeight - 1
            Marshal.Copy(Pixels, Row * targetWidth, New IntPtr(Locked.Scan0.ToInt64() + CLng(Row) * Locked.Stride), targetWidth)
        Next
        Result.UnlockBits(Locked)
        Return Result
    End Function
End Class

''' <summary>
''' The video window: a child control of the owner window that paints the renderer's last frame.
''' </summary>
Public Class VideoPanel
    Inherits Control

    Private Renderer As VideoRendererFilter

    Public Sub New(ByVal renderer As VideoRendererFilter)
        Me.Renderer = renderer
        DoubleBuffered = True
        BackColor = Color.Black
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Renderer.Paint(e.Graphics)
    End Sub
End Class

''' <summary>
''' The video renderer. The graph hands its IVideoWindow calls on to Owner, Visible and Position.
''' </summary>
Public Class VideoRendererFilter
    Inherits StreamFilter
    Implements IQualProp

    Private Panel As VideoPanel
    Private DisplaySize As Size
    Private Clock As Stopwatch
    Private Pending As Bitmap
    Private PendingStart As Long
    Private Shown As Bitmap
    Private PaintQueued As Boolean
    Private Drawn, Dropped As Integer
    Private FirstDraw, LastDraw, GapSum, GapSquares, SyncSum, SyncSquares As Double

    Public Sub New()
        Name = "Video Renderer"
        Pins.Add(New StreamPin(Me, PinDirection.Input, MediaType.Video))
    End Sub

    Public Overrides Sub Run(ByVal clock As Stopwatch)
        SyncLock Me
            Me.Clock = clock
            Drawn = 0
            Dropped = 0
            GapSum = 0 : GapSquares = 0 : SyncSum = 0 : SyncSquares = 0
        End SyncLock
        MyBase.Run(clock)
    End Sub

#Region " Video window "
    ''' <summary>
    ''' The window becomes a child of the owner (a control of this process), filling it until
    ''' Position is set; IntPtr.Zero removes it.
    ''' </summary>
    Public Sub SetOwner(ByVal owner As IntPtr)
        SyncLock Me
            PaintQueued = False
        End SyncLock
        If Panel IsNot Nothing Then
            Dim Old As VideoPanel = Panel
            Panel = Nothing
            OnUiThread(Old, Sub()
                               If Old.Parent IsNot Nothing Then Old.Parent.Controls.Remove(Old)
                               Old.Dispose()
                           End Sub)
        End If
        Dim Host As Control = Control.FromHandle(owner)
        ' Only a window that is a control of this process can own the video window here, whereas
        ' DirectShow accepts any window handle.
        If owner = IntPtr.Zero OrElse Host Is Nothing Then Return
        OnUiThread(Host, Sub()
                             Dim Created As New VideoPanel(Me)
                             ' The panel stays hidden until put_Visible is called, because there
                             ' is no AutoShow. In DirectShow the video window by default shows
                             ' itself when the graph runs.
                             Created.Visible = False
                             Created.Bounds = Host.ClientRectangle
                             DisplaySize = Created.ClientSize
                             Host.Controls.Add(Created)
                             Created.BringToFront()
                             Panel = Created
                         End Sub)
    End Sub

    Public Sub SetVisible(ByVal visible As Boolean)
        Dim Target As VideoPanel = Panel
        If Target IsNot Nothing Then OnUiThread(Target, Sub() Target.Visible = visible)
    End Sub

    Public Sub SetPosition(ByVal left As Integer, ByVal top As Integer, ByVal width As Integer, ByVal height As Integer)
        Dim Target As VideoPanel = Panel
        If Target IsNot Nothing Then OnUiThread(Target, Sub()
                                                           Target.Bounds = New Rectangle(left, top, width, height)
                                                           DisplaySize = Target.ClientSize
                                                       End Sub)
    End Sub

    Private Shared Sub OnUiThread(ByVal target As Control, ByVal action As MethodInvoker)
        If target.InvokeRequired Then target.Invoke(action) Else action()
    End Sub
#End Region

    ''' <summary>
    ''' Converts the frame for the window; a frame still waiting to be painted is dropped.
    ''' </summary>
    Public Overrides Sub Receive(ByVal pin As StreamPin, ByVal sample As MediaSample)
        If Not Running Then Return
        Dim Target As VideoPanel = Panel
        Dim Size As Size = DisplaySize
        ' Without an owner the frame is dropped, whereas DirectShow's renderer shows frames in a
        ' top-level window of its own.
        If Target Is Nothing OrElse Size.Width <= 0 OrElse Size.Height <= 0 Then
            SyncLock Me
                Dropped += 1
            End SyncLock
            Return
        End If
        Dim Picture As Bitmap = VideoFormats.ToBitmap(pin.Type, sample.Data, Size.Width, Size.Height)
        Dim Queue As Boolean
        SyncLock Me
            ' Frames are not scheduled by their start time against a clock as in DirectShow. Each
            ' frame is shown at the next paint, and one still waiting is replaced and counted as
            ' dropped.
            If Pending IsNot Nothing Then
                Pending.Dispose()
                Dropped += 1
            End If
            Pending = Picture
            PendingStart = sample.Start
            Queue = Not PaintQueued
            PaintQueued = True
        End SyncLock
        If Queue Then
            Try
                Target.BeginInvoke(New MethodInvoker(AddressOf Target.Refresh))
            Catch ex As Exception
                Debug.WriteLine("Video window gone: " & ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Paints the newest frame and counts it as drawn (gap to the last one, offset from its start time).
    ''' </summary>
    Public Sub Paint(ByVal graphics As Graphics)
        SyncLock Me
            PaintQueued = False
            If Pending IsNot Nothing Then
                If Shown IsNot Nothing Then Shown.Dispose()
                Shown = Pending
                Pending = Nothing
                Dim Now As Double = Clock.Elapsed.TotalMilliseconds
                If Drawn > 0 Then
                    Dim Gap As Double = Now - LastDraw
                    GapSum += Gap
                    GapSquares += Gap * Gap
                Else
                    FirstDraw = Now
                End If
                Dim Offset As Double = Now - PendingStart / 10000.0
                SyncSum += Offset
                SyncSquares += Offset * Offset
                LastDraw = Now
                Drawn += 1
            End If
            If Shown IsNot Nothing Then graphics.DrawImageUnscaled(Shown, 0, 0)
        End SyncLock
    End Sub

    Private Shared Function Deviation(ByVal sum As Double, ByVal squares As Double, ByVal count As Integer) As Integer
        If count < 1 Then Return 0
        Dim Mean As Double = sum / count
        Return CInt(Math.Sqrt(Math.Max(0, squares / count - Mean * Mean)))
    End Function

#Region " IQualProp "
    Public Function get_FramesDroppedInRenderer(ByRef pcFrames As Integer) As Integer Implements IQualProp.get_FramesDroppedInRenderer
        pcFrames = Dropped
        Return 0
    End Function

    Public Function get_FramesDrawn(ByRef pcFramesDrawn As Integer) As Integer Implements IQualProp.get_FramesDrawn
        pcFramesDrawn = Drawn
        Return 0
    End Function

    ''' <summary>
    ''' Frames per second x100 between the first and the last frame drawn.
    ''' </summary>
    Public Function get_AvgFrameRate(ByRef piAvgFrameRate As Integer) As Integer Implements IQualProp.get_AvgFrameRate
        SyncLock Me
            piAvgFrameRate = If(Drawn > 1 AndAlso LastDraw > FirstDraw, CInt((Drawn - 1) * 100000.0 / (LastDraw - FirstDraw)), 0)
        End SyncLock
        Return 0
    End Function

    ''' <summary>
    ''' Standard deviation of the gaps between frames drawn, in ms.
    ''' </summary>
    Public Function get_Jitter(ByRef iJitter As Integer) As Integer Implements IQualProp.get_Jitter
        SyncLock Me
            iJitter = Deviation(GapSum, GapSquares, Drawn - 1)
        End SyncLock
        Return 0
    End Function

    ''' <summary>
    ''' Mean time from a frame's start time to its drawing, in ms.
    ''' </summary>
    Public Function get_AvgSyncOffset(ByRef piAvg As Integer) As Integer Implements IQualProp.get_AvgSyncOffset
        SyncLock Me
            piAvg = If(Drawn > 0, CInt(SyncSum / Drawn), 0)
        End SyncLock
        Return 0
    End Function

    Public Function get_DevSyncOffset(ByRef piDev As Integer) As Integer Implements IQualProp.get_DevSyncOffset
        SyncLock Me
            piDev = Deviation(SyncSum, SyncSquares, Drawn)
        End SyncLock
        Return 0
    End Function
#End Region
End Class
