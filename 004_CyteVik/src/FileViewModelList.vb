' Keeps an observable list of file entries that is read from and written to a Shortcuts XML
' resource, and can also fill itself by walking a folder tree. Load reads the Item elements into a
' SortedSet, so their order and any dropped duplicates depend on how FileViewModel compares. The
' shadowing Add and Move renumber every entry's ID to its list position after each change. Save
' rebuilds the Shortcuts element from the current list and writes it under the application path.
' Scan prepends files with negative IDs, and no renumbering follows.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Windows

Public Class FileViewModelList : Inherits ObservableCollection(Of FileViewModel)

	Public Sub Load()

		Dim x As New Xml.XmlDocument
		Dim stream As IO.Stream = Application.GetContentStream(New Uri("/Shortcuts.xml", UriKind.Relative)).Stream
		x.Load(stream)
		stream.Close()

		Dim nd As Xml.XmlNode
		Dim it As FileViewModel
		' Entries that FileViewModel's comparison treats as equal are stored only once here.
		Dim sorted As New SortedSet(Of FileViewModel)
		For Each nd In x("Shortcuts").ChildNodes
			it = New FileViewModel(Integer.Parse(nd.Attributes("ID").Value), nd.Attributes("Name").Value, nd.Attributes("Path").Value)
			sorted.Add(it)
		Next
		For Each it In sorted
			Me.Add(it)
			it.ID = Me.IndexOf(it)
		Next

	End Sub

	Public Sub Save()
		Dim x As New Xml.XmlDocument
		Dim stream As IO.Stream = Application.GetContentStream(New Uri("/Shortcuts.xml", UriKind.Relative)).Stream
		x.Load(stream)
		stream.Close()


		' RemoveAll clears the element's attributes as well as its children, so only the freshly
		' built Item elements remain.
		x("Shortcuts").RemoveAll()

		Dim item As Xml.XmlElement
		For Each it As FileViewModel In Me
			item = x.CreateElement("Item")
			item.Attributes.Append(x.CreateAttribute("ID"))
			item.Attributes.Append(x.CreateAttribute("Name"))
			item.Attributes.Append(x.CreateAttribute("Path"))
			item.Attributes("ID").Value = it.ID.ToString
			item.Attributes("Name").Value = it.Name
			item.Attributes("Path").Value = it.Path
			x("Shortcuts").AppendChild(item)
		Next

		x.Save(IO.Path.Combine(Config.ApplicationPath, "Shortcuts.xml"))

	End Sub

	''' <summary>
	''' These renumbering versions are Shadows, so they run only when called through a
	''' FileViewModelList reference.
	''' </summary>
	Public Shadows Sub Move(oldIndex As Integer, newIndex As Integer)
		MyBase.Move(oldIndex, newIndex)
		Dim i As Integer = 0
		For Each it As FileViewModel In Me
			it.ID = i
			i += 1
		Next
	End Sub

	Public Shadows Sub Add(NewObj As FileViewModel)
		MyBase.Add(NewObj)
		Dim i As Integer = 0
		For Each it As FileViewModel In Me
			it.ID = i
			i += 1
		Next
	End Sub

	Public Sub Scan(strPath As String)
		Scan(Nothing, strPath)
	End Sub

	Public Sub Scan(Prj As CyteVik.Project, strPath As String)
		If IO.Directory.Exists(strPath) Then m_Scan(Prj, strPath)
	End Sub

	Private Sub m_Scan(Prj As CyteVik.Project, strPath As String)
		Dim strFile As String
		Dim vm As FileViewModel
		Dim i As Integer

		' Files are sorted descending and each one goes to index 0, so they end up in ascending
		' order. A folder's subfolders are scanned afterwards, so their files come before the
		' folder's own. The counter i is local to each call, so IDs restart at -1 in every folder.
		' When Prj is given, no entries are added.
		For Each strFile In IO.Directory.GetFiles(strPath, "*.*").OrderByDescending(Function(s) s)
			i -= 1
			If (Prj Is Nothing) Then
				vm = New FileViewModel(i, Path.GetFileName(strFile), strFile)
				Me.Insert(0, vm)
			End If
		Next
		For Each x As String In IO.Directory.GetDirectories(strPath).OrderByDescending(Function(s) s)
			m_Scan(Prj, x)
		Next
	End Sub

End Class
