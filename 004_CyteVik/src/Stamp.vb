Imports System.IO
Imports System.Windows
<Serializable>
Public Class Stamp
    Public Text As String
    Public FontSize As Single = 60
    Public Angle As Single = 30
    Public Transparency As Single = 0.5
    Public Shared Function CreateFromConfig() As Stamp
        Dim st As Stream = Application.GetContentStream(New Uri("/stampconfig.xml", UriKind.Relative)).Stream
        Dim Stamp = SerializerExtension.Load("CyteVik.Stamp", st)
        st.Close()
        Return Stamp
    End Function
    Public Shared Function CreateFromFile(XMLFile As String) As Stamp
        Try
            Using stream As New FileStream(XMLFile, FileMode.Open, FileAccess.Read)
                Return SerializerExtension.Load("CyteVik.Stamp", stream)
            End Using
        Catch ex As Exception
            ' Any failure, such as a missing or unreadable file, gives Nothing instead of an
            ' exception, so callers must check the result.
            Return Nothing
        End Try
    End Function
End Class
