' Stand-in for the mail program that 004_CyteVik drives late-bound through
' CreateObject("Outlook.Application"); the program is not served and there is no COM here. Only the
' members that 004_CyteVik calls. Contacts are read from Outlook\contacts.xml beside the program
' (<Contacts><Contact FullName="" LastName="" CompanyName="" Email1Address=""/></Contacts>; no file
' means no contacts); a mail that is displayed is written out as an .eml file (MimeKit) in the
' folder Outlook under the temp path.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml.Linq

Namespace Outlook

    ''' <summary>
    ''' The mail program: its address book and new mails.
    ''' </summary>
    <ProgId("Outlook.Application")>
    Public Class Application

        ''' <summary>
        ''' The file the contacts are read from.
        ''' </summary>
        Friend Shared ReadOnly Property ContactsFile As String
            Get
                Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Outlook", "contacts.xml")
            End Get
        End Property

        ''' <summary>
        ''' The folder displayed mails are written to.
        ''' </summary>
        Friend Shared ReadOnly Property MailFolder As String
            Get
                Return Path.Combine(Path.GetTempPath(), "Outlook")
            End Get
        End Property

        ''' <summary>
        ''' The only namespace is "MAPI".
        ''' </summary>
        Public Function GetNamespace(Type As String) As [NameSpace]
            If Not String.Equals(Type, "MAPI", StringComparison.OrdinalIgnoreCase) Then Throw New ArgumentException("Unknown namespace " & Type, NameOf(Type))
            Return New [NameSpace]
        End Function

        ''' <summary>
        ''' A new item; only mails (ItemType 0) are made.
        ''' </summary>
        Public Function CreateItem(ItemType As Integer) As MailItem
            If ItemType <> 0 Then Throw New NotSupportedException("Only mail items (0) can be created.")
            Return New MailItem
        End Function

        Friend Shared Function ReadContacts() As List(Of ContactItem)
            Dim contacts As New List(Of ContactItem)
            If Not File.Exists(ContactsFile) Then Return contacts
            For Each element In XDocument.Load(ContactsFile).Root.Elements("Contact")
                contacts.Add(New ContactItem(CStr(element.Attribute("FullName")),
                                             CStr(element.Attribute("LastName")),
                                             CStr(element.Attribute("CompanyName")),
                                             CStr(element.Attribute("Email1Address"))))
            Next
            Return contacts
        End Function
    End Class

    ''' <summary>
    ''' The session with the mail store.
    ''' </summary>
    Public Class [NameSpace]

        Friend Sub New()
        End Sub

        ''' <summary>
        ''' The stand-in has no profiles or passwords; logging on only opens the session. The callers
        ''' pass Missing.Value for the password, which late binding counts as left out, so the
        ''' parameters after the profile are optional.
        ''' </summary>
        Public Sub Logon(Profile As Object, Optional Password As Object = Nothing, Optional ShowDialog As Object = Nothing, Optional NewSession As Object = Nothing)
        End Sub

        Public Sub Logoff()
        End Sub

        ''' <summary>
        ''' A default folder; only the contacts folder (10) is kept.
        ''' </summary>
        Public Function GetDefaultFolder(FolderType As Integer) As MAPIFolder
            If FolderType <> 10 Then Throw New NotSupportedException("Only the contacts folder (10) is kept.")
            Return New MAPIFolder(New Items(Application.ReadContacts))
        End Function
    End Class

    Public Class MAPIFolder
        Private ReadOnly m_Items As Items

        Friend Sub New(items As Items)
            m_Items = items
        End Sub

        Public ReadOnly Property Items As Items
            Get
                Return m_Items
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The items of a folder, in file order.
    ''' </summary>
    Public Class Items
        Implements IEnumerable

        Private ReadOnly m_List As List(Of ContactItem)

        Friend Sub New(list As List(Of ContactItem))
            m_List = list
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_List.GetEnumerator
        End Function
    End Class

    Public Class ContactItem
        Private ReadOnly m_FullName As String
        Private ReadOnly m_LastName As String
        Private ReadOnly m_CompanyName As String
        Private ReadOnly m_Email As String

        Friend Sub New(fullName As String, lastName As String, companyName As String, email As String)
            m_FullName = If(fullName, String.Empty)
            m_LastName = If(lastName, String.Empty)
            m_CompanyName = If(companyName, String.Empty)
            m_Email = If(email, String.Empty)
        End Sub

        Public ReadOnly Property FullName As String
            Get
                Return m_FullName
            End Get
        End Property

        Public ReadOnly Property LastName As String
            Get
                Return m_LastName
            End Get
        End Property

        Public ReadOnly Property CompanyName As String
            Get
                Return m_CompanyName
            End Get
        End Property

        Friend ReadOnly Property Email As String
            Get
                Return m_Email
            End Get
        End Property
    End Class

End Namespace
