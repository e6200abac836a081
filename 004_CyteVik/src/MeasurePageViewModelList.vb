' Builds the pages of a device measurement sheet from a project's components whose reference
' contains "F" and whose name contains "FI". Matching entries are reduced to a device id and
' collected. They are then sorted by letters followed by zero-padded digits and dealt into
' MeasurePageViewModel pages of DevicesPerPage slots each. ImportDevicesFromDrawing reads
' components from the CAD drawing, and ImportDevices reads the same fields from an OLE DB material
' database. Either way, the collection gains at least one page, possibly empty.
Imports System.Text.RegularExpressions

Public Class MeasurePageViewModelList
    Inherits ObjectModel.ObservableCollection(Of MeasurePageViewModel)

    Public Sub New()
        MyBase.New
    End Sub

    ''' <summary>
    ''' Fills the collection from the drawing as soon as it is constructed.
    ''' </summary>
    Public Sub New(Prj As Project)
        MyBase.New
        ImportDevicesFromDrawing(Prj)
    End Sub

    Private Sub ImportDevices(Prj As Project)
        Dim Conn As Data.OleDb.OleDbConnection = Nothing
        Dim row As Data.IDataRecord
        Dim r As Integer = 0
        ' The first page exists before any data is read so that the Finally or Else branch always
        ' has a page to add.
        Dim DeviceVM As New MeasurePageViewModel With {.Id = Prj.ID.ToString}
        Dim DbPath As String = Prj.MaterialDataBase

        ' A missing database file yields a single empty page.
        If IO.File.Exists(DbPath) Then
            Try
                Conn = New Data.OleDb.OleDbConnection(Config.ConnString & DbPath)
                Conn.Open()
                Dim command As New Data.OleDb.OleDbCommand("SELECT Anzahl,Bezugname,Bauteilname,Artikel,Koordinaten,BlattPfad,Text1,Symboltyp,Kabeladern FROM mat WHERE Bezugname LIKE '%F%' AND Bauteilname LIKE '%FI%'", Conn)

                ' Cycle through Switches in the database
                Dim List As New List(Of MeasuredDevice)
                For Each row In command.ExecuteReader
                    Dim dm As String
                    ' Ids starting with "=" carry a prefix. "=A1-F3" splits into two parts and
                    ' becomes "-F3", while any other split count keeps only the first part.
                    If Microsoft.VisualBasic.Left(row(1).ToString, 1) = "=" Then
                        ' Design / multiprojekt
                        Dim parts As String() = row(1).ToString.Split("-"c)
                        If parts.GetUpperBound(0) = 1 Then
                            ' multiprojekt
                            dm = "-" & parts(1)
                        Else
                            ' Design
                            dm = parts(0)
                        End If
                    Else
                        dm = row(1).ToString
                    End If
                    ' Name comes from the Artikel column with dots removed; Article is left empty.
                    List.Add(New MeasuredDevice With {.Id = dm, .Name = row(3).ToString.Replace(".", ""), .Article = ""})
                Next row

                ' The sort key drops dashes, then puts letters before digits padded to four
                ' places. "-F3" gives "F0003" and "-F12" gives "F0012", so F3 precedes F12.
                For Each x In From y In List Order By Regex.Replace(y.Id.Replace("-", ""), "[\d]", "") & Regex.Replace(y.Id.Replace("-", ""), "[^\d]", "").PadLeft(4, "0"c) Select y
                    ' A full page is added only when another device needs a slot, so an exact
                    ' multiple of DevicesPerPage adds no trailing empty page. Devices must already
                    ' hold DevicesPerPage entries.
                    If r = MeasurePageViewModel.DevicesPerPage Then
                        Me.Add(DeviceVM)
                        r = 0
                        DeviceVM = New MeasurePageViewModel With {.Id = Prj.ID.ToString}
                    End If
                    DeviceVM.Devices(r).Id = x.Id
                    DeviceVM.Devices(r).Name = x.Name
                    DeviceVM.Devices(r).Article = x.Article
                    r += 1
                Next

            Catch ex As Exception

            Finally
                ' Runs after success or a swallowed exception, adding whatever page was being
                ' filled before closing the connection.
                Me.Add(DeviceVM)
                If Conn IsNot Nothing AndAlso Conn.State <> Data.ConnectionState.Closed Then
                    Conn.Close()
                End If
            End Try
        Else
            Me.Add(DeviceVM)
        End If

    End Sub


    Private Sub ImportDevicesFromDrawing(Prj As Project)

        Dim r As Integer = 0
        Dim DeviceVM As New MeasurePageViewModel With {.Id = Prj.ID.ToString}

        ' If this returns Nothing, the loop is skipped and only the empty first page is added.
        Dim Comps As List(Of MaterialDataRow) = CadAutomatics.GetComponentsFromDrawing(Prj, Config.CadDefaultFile)

        Try
            If Comps IsNot Nothing Then
                ' Cycle through Switches in Drawing
                Dim List As New List(Of MeasuredDevice)
                ' The later ordering is stable, so this Sort and numeric Path order only breaks
                ' ties between equal sort keys.
                For Each row In (From x In Comps Where x.Id.Id.Contains("F") AndAlso x.Name.Contains("FI") Order By x.Sort, x.Path.ToInt64 Select x)
                    Dim dm As String
                    If Microsoft.VisualBasic.Left(row.Id.Id, 1) = "=" Then
                        ' Design / multiprojekt
                        Dim parts As String() = row.Id.Id.Split("-"c)
                        If parts.GetUpperBound(0) = 1 Then
                            ' multiprojekt
                            dm = "-" & parts(1)
                        Else
                            ' Design
                            dm = parts(0)
                        End If
                    Else
                        dm = row.Id.Id
                    End If
                    ' Name is taken from the component's Article with dots removed, mirroring the
                    ' database import.
                    List.Add(New MeasuredDevice With {.Id = dm, .Name = row.Article.Replace(".", ""), .Article = ""})
                Next row

                ' Add the ordered devices to the Pages
                For Each x In From y In List Order By Regex.Replace(y.Id.Replace("-", ""), "[\d]", "") & Regex.Replace(y.Id.Replace("-", ""), "[^\d]", "").PadLeft(4, "0"c) Select y
                    If r = MeasurePageViewModel.DevicesPerPage Then
                        Me.Add(DeviceVM)
                        r = 0
                        DeviceVM = New MeasurePageViewModel With {.Id = Prj.ID.ToString}
                    End If
                    DeviceVM.Devices(r).Id = x.Id
                    DeviceVM.Devices(r).Name = x.Name
                    DeviceVM.Devices(r).Article = x.Article
                    r += 1
                Next

            End If
        Finally
            ' Always adds the last page, so an empty import still yields one page.
            Me.Add(DeviceVM)
        End Try
    End Sub

End Class
