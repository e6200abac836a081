' Drives Outlook through late-bound COM objects. Each method creates the Outlook application
' object, gets its MAPI namespace and logs on. It then reads the items of default folder 10,
' creates a new mail item, or does both, and logs off in a Finally block. Contacts are matched
' either by company name or by a non-empty last name that appears inside a given string. The
' MailTo overloads address the mail to the given or matched contact, add attachments or an HTML
' link, and show it with Display so the user sends it.
Imports System.Reflection

Public Class OutlookExtension

    Public Shared Function Find(strName As String)

        Dim MyOutlook As Object = CreateObject("Outlook.Application")
        Dim oNamespace As Object = MyOutlook.GetNamespace("mapi")
        Dim ContactsFolder As Object

        ' Every method pairs this Logon with the Logoff in its Finally block, so the session ends
        ' whether the work succeeds or fails.
        oNamespace.Logon("Outlook", Missing.Value, False, True)

        ContactsFolder = oNamespace.GetDefaultFolder(10).Items

        Dim ContactItem As Object

        Try

            For Each ContactItem In ContactsFolder
                ' Contacts with an empty last name are skipped because strName.Contains("") is
                ' True for any string, which would make such a contact match every name.
                If ContactItem.LastName <> "" Then
                    ' This is a substring match: the first contact, in folder order, whose
                    ' LastName appears anywhere in strName is returned, e.g. LastName "Lee"
                    ' matches strName "Lee Engineering".
                    If strName.Contains(ContactItem.LastName) Then
                        Return ContactItem
                    End If
                End If
            Next
        Catch
            Console.WriteLine("an error occurred")
        Finally

            oNamespace.Logoff()

            oNamespace = Nothing
            ContactsFolder = Nothing
            ContactItem = Nothing

        End Try

        Return Nothing

    End Function

    Public Shared Function FindByCompany(strCompany As String) As IEnumerable

        Dim MyOutlook As Object = CreateObject("Outlook.Application")
        Dim oNamespace As Object = MyOutlook.GetNamespace("mapi")

        oNamespace.Logon("Outlook", Missing.Value, False, True)

        Try

            Return From ContactItem As Object In CType(oNamespace.GetDefaultFolder(10).Items, IEnumerable) Where ContactItem.CompanyName = strCompany

        Catch e As Exception


            ' On an exception the function result is Nothing, so callers must handle a missing
            ' sequence.
            FindByCompany = Nothing
        Finally

            oNamespace.Logoff()

        End Try

    End Function

    Public Shared Sub MailTo(Obj As Object, files As String())


        Dim MyOutlook As Object = CreateObject("Outlook.Application")
        Dim oNamespace As Object = MyOutlook.GetNamespace("mapi")

        oNamespace.Logon("Outlook", Missing.Value, False, True)

        Try

            Dim NewEmail As Object = MyOutlook.CreateItem(0&)

            NewEmail.Recipients.Add(Obj.FullName)
            If files IsNot Nothing Then
                For i As Integer = 0 To files.GetUpperBound(0)

                    ' Attachment positions count from 1, so file index i goes to position i + 1
                    ' and the files keep their array order.
                    NewEmail.Attachments.Add(files(i), 5, i + 1, "Anhang")
                Next

            End If

            NewEmail.Display()

        Catch e As Exception


        Finally

            oNamespace.Logoff()

        End Try

    End Sub

    ''' <summary>
    ''' The name of the project's drawing folder, "&lt;ID&gt; - &lt;name&gt;".
    ''' </summary>
    Private Shared Function GetProjectFileName(Prj As Project) As String
        ' Returns the last segment of DrawingPath, so a path ending in a separator gives an empty
        ' string.
        Return IO.Path.GetFileName(Prj.DrawingPath)
    End Function

    Public Shared Sub MailTo(Prj As Project, files As String())


        Dim MyOutlook As Object = CreateObject("Outlook.Application")
        Dim oNamespace As Object = MyOutlook.GetNamespace("mapi")

        oNamespace.Logon("Outlook", Missing.Value, False, True)

        Try

            ' Uses the same non-empty last-name substring test as Find, here against the project's
            ' Orderer; without a match the mail opens with no recipient.
            Dim Found = From ContactItem As Object In CType(oNamespace.GetDefaultFolder(10).Items, IEnumerable) Where ContactItem.LastName <> "" AndAlso Prj.Orderer.Contains(ContactItem.LastName)

            Dim NewEmail As Object = MyOutlook.CreateItem(0)

            If Found.Any Then

                NewEmail.Recipients.Add(Found.First.FullName)

            End If

            NewEmail.Subject = "Schaltplan " & GetProjectFileName(Prj)


            If files IsNot Nothing Then
                For i As Integer = 0 To files.GetUpperBound(0)

                    NewEmail.Attachments.Add(files(i), 1, 1, System.IO.Path.GetFileName(files(i)))
                Next

            End If

            NewEmail.Display()

        Catch e As Exception


        Finally

            oNamespace.Logoff()

        End Try

    End Sub


    Public Shared Sub MailTo(Prj As Project, link As String, text As String)


        Dim MyOutlook As Object = CreateObject("Outlook.Application")
        Dim oNamespace As Object = MyOutlook.GetNamespace("mapi")

        oNamespace.Logon("Outlook", Missing.Value, False, True)

        Try

            Dim Found = From ContactItem As Object In CType(oNamespace.GetDefaultFolder(10).Items, IEnumerable) Where ContactItem.LastName <> "" AndAlso Prj.Orderer.Contains(ContactItem.LastName)

            Dim NewEmail As Object = MyOutlook.CreateItem(0)

            If Found.Any Then

                NewEmail.Recipients.Add(Found.First.FullName)

            End If

            NewEmail.Subject = Prj.Name

            ' Chr(34) puts double quotes around the link for the href attribute; text becomes the
            ' visible link text.
            NewEmail.HTMLBody = "<HTML><BODY>Cad-Link zu Zeichnung:<br /><a href=" & Chr(34) & link & Chr(34) & ">" & text & "</a></BODY></HTML>"

            NewEmail.Display()

        Catch e As Exception


        Finally

            oNamespace.Logoff()

        End Try

    End Sub

End Class
