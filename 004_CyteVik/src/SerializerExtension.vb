' Extension helpers that move objects to and from XML with XmlSerializer, either through in-memory
' UTF-8 strings or through files. Serialize pairs with Deserialize, and Save pairs with Load(Of
' T). Load(Of T) writes the default value through Save when the file is missing, so a later call
' finds a file. The readers hand back a fallback value when they fail, while the writers rethrow.
Imports System.Xml.Serialization
Imports System.IO
Imports System.Text

#Region " Interface- Runtime Language "
Public Module SerializerExtension
#End Region
#Region " Extension- Runtime Language "

	<System.Runtime.CompilerServices.Extension()> _
	Public Function Serialize(Of T)(ByVal obj As T) As String
		Dim fs As MemoryStream = Nothing
		Dim xs As New XmlSerializer(GetType(T))
		Try
			fs = New MemoryStream
			xs.Serialize(fs, obj)
			' VB array bounds make this buffer one byte longer than the stream, but only fs.Length
			' bytes are decoded, so the spare byte never reaches the string.
			Dim bt(fs.Length) As Byte
			fs.Seek(0, SeekOrigin.Begin)
			fs.Read(bt, 0, fs.Length)
			Return New UTF8Encoding().GetString(bt, 0, fs.Length)
		Catch ex As Exception
			Debugger.Break()
			Throw
		Finally
			If fs IsNot Nothing Then
				fs.Close()
			End If
		End Try
	End Function

	<System.Runtime.CompilerServices.Extension()> _
	Public Function Deserialize(Of T As New)(XMLData As String) As T
		Dim returnValue As New T
		' A null string yields a new T from the parameterless constructor, and if parsing below
		' throws, that same instance is returned.
		If XMLData Is Nothing Then Return returnValue ' "Object Nothing in Xml String"
		Dim xs As New XmlSerializer(GetType(T))
		Dim mf As New MemoryStream
		Try
			Dim cnt = New UTF8Encoding().GetByteCount(XMLData)
			Dim bt(cnt) As Byte
			cnt = New UTF8Encoding().GetBytes(XMLData, 0, XMLData.Length, bt, 0)
			mf.Write(bt, 0, cnt)
			mf.Seek(0, SeekOrigin.Begin)
			returnValue = CType(xs.Deserialize(mf), T)
		Catch ex As Exception

		Finally
			If mf IsNot Nothing Then
				mf.Close()
			End If
		End Try
		Return returnValue
	End Function

	<System.Runtime.CompilerServices.Extension()> _
	Public Function Load(ByVal Typ As String, ByVal stream As IO.Stream) As Object
		Dim o As Object = Nothing
		Try
			' Typ must be a name that Type.GetType can resolve; otherwise, or if reading fails,
			' the result is Nothing.
			Dim xs As New XmlSerializer(Type.GetType(Typ))
			o = xs.Deserialize(stream)
		Catch ex As Exception
			Debugger.Break()
		End Try
		Return o
	End Function


	<System.Runtime.CompilerServices.Extension()> _
	Public Function ToUriString(ByVal Value As Long) As String
		' Zero maps to an empty string rather than "0".
		If Value = 0 Then
			Return ""
		Else
			Return Net.WebUtility.UrlEncode(Value.ToString())
		End If
	End Function

	<System.Runtime.CompilerServices.Extension()> _
	Public Async Function Save(Of T)(ByVal obj As T, file As String) As Task(Of T)

		Await Task.Run(Sub()
						   Dim fs As FileStream = Nothing
						   Try
							   fs = New FileStream(file, FileMode.Create)
							   Dim xs As New XmlSerializer(GetType(T))
							   xs.Serialize(fs, obj)
						   Catch ex As Exception
							   Debugger.Break()
							   Throw
						   Finally
							   If fs IsNot Nothing Then
								   fs.Close()
								   fs.Dispose()
							   End If
						   End Try
					   End Sub)

		Return obj
	End Function

	<System.Runtime.CompilerServices.Extension()> _
	Public Async Function Load(Of T)(file As String) As Task(Of T)
		Dim Retval As T
		If IO.File.Exists(file) Then
			Dim fs As FileStream = Nothing
			Try
				fs = New FileStream(file, FileMode.Open, FileAccess.Read)
				Dim xs As New XmlSerializer(GetType(T))
				Retval = CType(xs.Deserialize(fs), T)
			Catch ex As Exception
				Debugger.Break()
			Finally
				If fs IsNot Nothing Then
					fs.Close()
					fs.Dispose()
				End If
			End Try
			Return Retval
		Else
			' A missing file is created holding the default of T (Nothing for reference types),
			' and that default is returned.
			Await SerializerExtension.Save(Of T)(Retval, file)
			Return Retval
		End If
	End Function

End Module
#End Region
