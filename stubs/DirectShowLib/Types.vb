' Stand-in for the DirectShowLib library: the DirectShow structures, enumerations and GUIDs that
' ZenbeTra uses.
Imports System.Drawing

Namespace DirectShowLib

#Region " Structures "
    ''' <summary>
    ''' AM_MEDIA_TYPE. formatPtr is CoTaskMem memory of formatSize bytes; DsUtils.FreeAMMediaType frees it.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Class AMMediaType
        Public majorType As Guid
        Public subType As Guid
        <MarshalAs(UnmanagedType.Bool)> Public fixedSizeSamples As Boolean
        <MarshalAs(UnmanagedType.Bool)> Public temporalCompression As Boolean
        Public sampleSize As Integer
        Public formatType As Guid
        Public unkPtr As IntPtr
        Public formatSize As Integer
        Public formatPtr As IntPtr
    End Class

    ''' <summary>
    ''' RECT
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure DsRect
        Public left As Integer
        Public top As Integer
        Public right As Integer
        Public bottom As Integer
    End Structure

    ''' <summary>
    ''' BITMAPINFOHEADER (40 bytes)
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure BitmapInfoHeader
        Public Size As Integer
        Public Width As Integer
        Public Height As Integer
        Public Planes As Short
        Public BitCount As Short
        Public Compression As Integer
        Public ImageSize As Integer
        Public XPelsPerMeter As Integer
        Public YPelsPerMeter As Integer
        Public ClrUsed As Integer
        Public ClrImportant As Integer
    End Structure

    ''' <summary>
    ''' VIDEOINFOHEADER (88 bytes), the format block of FormatType.VideoInfo
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Class VideoInfoHeader
        Public SrcRect As DsRect
        Public TargetRect As DsRect
        Public BitRate As Integer
        Public BitErrorRate As Integer
        Public AvgTimePerFrame As Long
        Public BmiHeader As BitmapInfoHeader
    End Class

    ''' <summary>
    ''' VIDEO_STREAM_CONFIG_CAPS (128 bytes); frame intervals in 100 ns units.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Class VideoStreamConfigCaps
        Public guid As Guid
        Public VideoStandard As Integer
        Public InputSize As Size
        Public MinCroppingSize As Size
        Public MaxCroppingSize As Size
        Public CropGranularityX As Integer
        Public CropGranularityY As Integer
        Public CropAlignX As Integer
        Public CropAlignY As Integer
        Public MinOutputSize As Size
        Public MaxOutputSize As Size
        Public OutputGranularityX As Integer
        Public OutputGranularityY As Integer
        Public StretchTapsX As Integer
        Public StretchTapsY As Integer
        Public ShrinkTapsX As Integer
        Public ShrinkTapsY As Integer
        Public MinFrameInterval As Long
        Public MaxFrameInterval As Long
        Public MinBitsPerSecond As Integer
        Public MaxBitsPerSecond As Integer
    End Class

    ''' <summary>
    ''' CAUUID, filled by ISpecifyPropertyPages.GetPages: cElems GUIDs at pElems (CoTaskMem).
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure CAUUID
        Public cElems As Integer
        Public pElems As IntPtr
    End Structure

    ''' <summary>
    ''' A GUID passed by pointer that may be null: Nothing or any Guid.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Class DsGuid
        Private guid As Guid

        Public Sub New(ByVal g As Guid)
            guid = g
        End Sub

        Public Function ToGuid() As Guid
            Return guid
        End Function

        Public Overrides Function ToString() As String
            Return guid.ToString()
        End Function

        Public Shared Widening Operator CType(ByVal g As Guid) As DsGuid
            Return New DsGuid(g)
        End Operator

        Public Shared Widening Operator CType(ByVal g As DsGuid) As Guid
            Return g.guid
        End Operator
    End Class
#End Region

#Region " Enumerations "
    Public Enum PinDirection
        Input = 0
        Output = 1
    End Enum

    Public Enum OABool
        [False] = 0
        [True] = -1
    End Enum

    ''' <summary>
    ''' DirectShowLib's WindowStyle names every window style, but this stub names only these two, so
    ''' any other style has to be given as a number cast to the enum.
    ''' </summary>
    <Flags()> _
    Public Enum WindowStyle
        ClipChildren = &H2000000
        Child = &H40000000
    End Enum

    ''' <summary>
    ''' Only the completion code is named here, where DirectShowLib names every EC_ event code, so
    ''' other codes from GetEvent or WaitForCompletion come back as unnamed numbers.
    ''' </summary>
    Public Enum EventCode
        Complete = &H1
    End Enum
#End Region

#Region " GUIDs "
    ''' <summary>
    ''' These GUID classes keep only a few of DirectShowLib's fields, so a category, type, subtype
    ''' or format that isn't listed has to be written out as its own Guid.
    ''' </summary>
    Public NotInheritable Class FilterCategory
        Public Shared ReadOnly VideoInputDevice As New Guid("860bb310-5d01-11d0-bd3b-00a0c911ce86")
        Public Shared ReadOnly AudioInputDevice As New Guid("33d9a762-90c8-11d0-bd43-00a0c911ce86")
    End Class

    Public NotInheritable Class MediaType
        Public Shared ReadOnly Video As New Guid("73646976-0000-0010-8000-00aa00389b71")
        Public Shared ReadOnly Audio As New Guid("73647561-0000-0010-8000-00aa00389b71")
    End Class

    ''' <summary>
    ''' DsToString.MediaSubTypeToString gives the member names below.
    ''' </summary>
    Public NotInheritable Class MediaSubType
        Public Shared ReadOnly RGB24 As New Guid("e436eb7d-524f-11ce-9f53-0020af0ba770")
        Public Shared ReadOnly YUY2 As New Guid("32595559-0000-0010-8000-00aa00389b71")
        Public Shared ReadOnly YUYV As New Guid("56595559-0000-0010-8000-00aa00389b71")
        Public Shared ReadOnly UYVY As New Guid("59565955-0000-0010-8000-00aa00389b71")
        Public Shared ReadOnly NV12 As New Guid("3231564e-0000-0010-8000-00aa00389b71")
        Public Shared ReadOnly YV12 As New Guid("32315659-0000-0010-8000-00aa00389b71")
        Public Shared ReadOnly I420 As New Guid("30323449-0000-0010-8000-00aa00389b71")
        Public Shared ReadOnly Asf As New Guid("3db80f90-9412-11d1-aded-0000f8754b99")
    End Class

    Public NotInheritable Class FormatType
        Public Shared ReadOnly VideoInfo As New Guid("05589f80-c356-11ce-bf01-00aa0055595a")
    End Class

    Public NotInheritable Class PinCategory
        Public Shared ReadOnly Capture As New Guid("fb6c4281-0353-11d1-905f-0000c0cc16ba")
    End Class
#End Region

End Namespace
