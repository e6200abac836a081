' Reads the linker timestamp from the PE header of an assembly's loaded image and turns it into a
' local or given-zone time. The timestamp, or failing that the file's last-write time, becomes an
' integer day count measured from a fixed reference date.
Imports System.Reflection
Imports System.Runtime.InteropServices

Public Module AssemblyExtension

    Public Function GetLinkerDateTime(ByVal Assembly As Assembly, Optional ByVal tzi As TimeZoneInfo = Nothing) As DateTime
        Const PeHeaderOffset As Integer = 60
        Const LinkerTimestampOffset As Integer = 8
        Dim hInstance As IntPtr = Marshal.GetHINSTANCE(Assembly.ManifestModule)

        If hInstance = New IntPtr(-1) Then
            Throw New Exception("Failed to get HINSTANCE.")
        End If

        ' Offset 60 holds the file offset of the PE signature. The COFF timestamp sits 8 bytes
        ' past it, after the signature, machine and section-count fields, as seconds since the
        ' Unix epoch.
        Dim PeHeaderStart As Integer = Marshal.ReadInt32(hInstance, PeHeaderOffset)
        Dim SecondsSince1970 As Integer = Marshal.ReadInt32(hInstance, PeHeaderStart + LinkerTimestampOffset)
        Dim dt As New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)
        dt = dt.AddSeconds(SecondsSince1970)

        If tzi Is Nothing Then
            tzi = TimeZoneInfo.Local
        End If

        dt = TimeZoneInfo.ConvertTimeFromUtc(dt, tzi)
        Return dt

    End Function

    Public Function GetVersionCodeFromHeader(ByVal Assembly As Assembly) As Integer

        Try

            ' The fractional TotalDays is implicitly rounded to Integer, so 100.6 days yields 101.
            ' Any failure is swallowed and yields 0, including an assembly with no HINSTANCE.
            Return GetLinkerDateTime(Assembly).Subtract(#1/1/2015#).TotalDays

        Catch ex As Exception

        End Try

        Return 0

    End Function

    <Obsolete("Does not work anymore because of Regular Updates")>
    Public Function GetVersionCodeFromFile(ByVal Assembly As Assembly) As Integer

        Dim fi As New IO.FileInfo(Assembly.Location)

        If fi.Exists Then
            Return fi.LastWriteTime.Subtract(#1/1/2015#).TotalDays
        End If

        Return 0

    End Function

End Module
