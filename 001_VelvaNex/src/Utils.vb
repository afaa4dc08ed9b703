''' <summary>
''' Validation and conversion helpers for the settings parser. Each conversion checks IsNumeric
''' first and returns 0 when the check or the range test fails, so callers never see an exception.
''' Text is normalized to single spaces so it can be split on a space.
''' </summary>
Module Utils

#Region " Check Ip and port"
    ''' <summary>
    ''' Each of the four dot-separated parts must be numeric and between 0 and 255.
    ''' </summary>
    Friend Function IsValidIP(s As String) As Boolean
        Dim w() As String = s.Split(".")
        If w.Length <> 4 Then Return False
        For i = 0 To 3
            If Not IsNumeric(w(i)) Then Return False
            Dim n As Int32 = StringToInt32(w(i))
            If n < 0 Or n > 255 Then Return False
        Next
        Return True
    End Function
    Friend Function IsValidPort(s As String) As Boolean
        If Not IsNumeric(s) Then Return False
        Dim n As Int32 = StringToInt32(s)
        If n < &H1 Or n > &HFFFF Then Return False
        Return True
    End Function

#End Region

#Region " Safe String to Integer conversions"
    ''' <summary>
    ''' The Double from Val is range-checked and then narrowed on return, so fractional input is
    ''' rounded.
    ''' </summary>
    Friend Function StringToInt32(ByVal s As String) As Int32
        If Not IsNumeric(s) Then Return 0
        Dim n As Double = Val(s)
        If n < Int32.MinValue Or n > Int32.MaxValue Then Return 0
        Return n
    End Function
    Friend Function StringToUInt16(ByVal s As String) As UInt16
        If Not IsNumeric(s) Then Return 0
        Dim n As Double = Val(s)
        If n < &H0 Or n > &HFFFF Then Return 0
        Return n
    End Function
#End Region

#Region " Platform and text"
    ''' <summary>
    ''' This is true only on the Win32NT platform. The winmm timer calls are gated on it.
    ''' </summary>
    Friend Function OperatingSystemIsWindows() As Boolean
        Return Environment.OSVersion.Platform = PlatformID.Win32NT
    End Function
    ' Tabs become spaces, runs of spaces one space, and the ends are trimmed.
    Friend Function ReplaceMultipleSpacesAndTabAndTrim(ByVal s As String) As String
        s = s.Replace(vbTab, " ")
        While s.Contains("  ")
            s = s.Replace("  ", " ")
        End While
        Return s.Trim
    End Function
#End Region

End Module
