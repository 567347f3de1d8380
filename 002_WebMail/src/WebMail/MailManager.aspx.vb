' Builds the mail manager page as one XML string and hands it to an Xml control, which renders it
' through a per-language XSLT when a session language is set. The string is filled in a fixed
' order: style values from application settings, then results of any posted IMAP folder create,
' rename or delete, then contact add or remove results, then the folder list, the user's address
' book and the selected contact's details. The address book is a per-user XML file under the
' AddressBook folder, named after the session user name, with one Contact element per entry keyed
' by an id attribute holding the primary email. Folder changes run before the folder list is read
' so the list shows them, and the file check runs before removal and display so those find a file
' to load.
Option Strict Off
Option Explicit On
Namespace WebMail
Public Class MailManager
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Receives the finished XML string in Page_Load and renders it on the page.
    ''' </summary>
    Protected WithEvents XmlMailManager As System.Web.UI.WebControls.Xml

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Runs on every request, so each load re-reads settings, the IMAP folder list and the address
    ''' book file, and applies whatever form or query-string action came with the request.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim strXmlMailManager As Object
        Dim objReturnMSG As Object
        ' Each setting is placed between its tags exactly as stored; a missing key concatenates as
        ' an empty string, giving an empty element rather than an error.
        strXmlMailManager = "<MailManager>" & vbCrLf
        strXmlMailManager = strXmlMailManager & "<MailManagerMainHeadingFontName>" & System.Configuration.ConfigurationSettings.AppSettings("MailManagerMainHeadingFontName") & "</MailManagerMainHeadingFontName>" & vbCrLf
        strXmlMailManager = strXmlMailManager & "<MailManagerMainHeadingFontSize>" & System.Configuration.ConfigurationSettings.AppSettings("MailManagerMainHeadingFontSize") & "</MailManagerMainHeadingFontSize>" & vbCrLf
        strXmlMailManager = strXmlMailManager & "<MailManagerMainHeadingFontColor>" & System.Configuration.ConfigurationSettings.AppSettings("MailManagerMainHeadingFontColor") & "</MailManagerMainHeadingFontColor>" & vbCrLf
        strXmlMailManager = strXmlMailManager & "<MailManagerStaticFontName>" & System.Configuration.ConfigurationSettings.AppSettings("MailManagerStaticFontName") & "</MailManagerStaticFontName>" & vbCrLf
        strXmlMailManager = strXmlMailManager & "<MailManagerStaticFontSize>" & System.Configuration.ConfigurationSettings.AppSettings("MailManagerStaticFontSize") & "</MailManagerStaticFontSize>" & vbCrLf
        strXmlMailManager = strXmlMailManager & "<MailManagerStaticFontColor>" & System.Configuration.ConfigurationSettings.AppSettings("MailManagerStaticFontColor") & "</MailManagerStaticFontColor>" & vbCrLf
        strXmlMailManager = strXmlMailManager & "<MailManagerDynamicFontName>" & System.Configuration.ConfigurationSettings.AppSettings("MailManagerDynamicFontName") & "</MailManagerDynamicFontName>" & vbCrLf
        strXmlMailManager = strXmlMailManager & "<MailManagerDynamicFontSize>" & System.Configuration.ConfigurationSettings.AppSettings("MailManagerDynamicFontSize") & "</MailManagerDynamicFontSize>" & vbCrLf
        strXmlMailManager = strXmlMailManager & "<MailManagerDynamicFontColor>" & System.Configuration.ConfigurationSettings.AppSettings("MailManagerDynamicFontColor") & "</MailManagerDynamicFontColor>" & vbCrLf
        strXmlMailManager = strXmlMailManager & "<MailManagerTabFontName>" & System.Configuration.ConfigurationSettings.AppSettings("MailManagerTabFontName") & "</MailManagerTabFontName>" & vbCrLf
        strXmlMailManager = strXmlMailManager & "<MailManagerTabFontSize>" & System.Configuration.ConfigurationSettings.AppSettings("MailManagerTabFontSize") & "</MailManagerTabFontSize>" & vbCrLf
        strXmlMailManager = strXmlMailManager & "<MailManagerTabFontColor>" & System.Configuration.ConfigurationSettings.AppSettings("MailManagerTabFontColor") & "</MailManagerTabFontColor>" & vbCrLf
        strXmlMailManager = strXmlMailManager & "<MailManagerStaticLinksFontName>" & System.Configuration.ConfigurationSettings.AppSettings("MailManagerStaticLinksFontName") & "</MailManagerStaticLinksFontName>" & vbCrLf
        strXmlMailManager = strXmlMailManager & "<MailManagerStaticLinksFontSize>" & System.Configuration.ConfigurationSettings.AppSettings("MailManagerStaticLinksFontSize") & "</MailManagerStaticLinksFontSize>" & vbCrLf
        strXmlMailManager = strXmlMailManager & "<MailManagerStaticLinksFontColor>" & System.Configuration.ConfigurationSettings.AppSettings("MailManagerStaticLinksFontColor") & "</MailManagerStaticLinksFontColor>" & vbCrLf
        strXmlMailManager = strXmlMailManager & "<MailManagerDynamicLinksFontName>" & System.Configuration.ConfigurationSettings.AppSettings("MailManagerDynamicLinksFontName") & "</MailManagerDynamicLinksFontName>" & vbCrLf
        strXmlMailManager = strXmlMailManager & "<MailManagerDynamicLinksFontSize>" & System.Configuration.ConfigurationSettings.AppSettings("MailManagerDynamicLinksFontSize") & "</MailManagerDynamicLinksFontSize>" & vbCrLf
        strXmlMailManager = strXmlMailManager & "<MailManagerDynamicLinksFontColor>" & System.Configuration.ConfigurationSettings.AppSettings("MailManagerDynamicLinksFontColor") & "</MailManagerDynamicLinksFontColor>" & vbCrLf
        strXmlMailManager = strXmlMailManager & "<MailManagerDynamicTextFontName>" & System.Configuration.ConfigurationSettings.AppSettings("MailManagerDynamicTextFontName") & "</MailManagerDynamicTextFontName>" & vbCrLf
        strXmlMailManager = strXmlMailManager & "<MailManagerDynamicTextFontSize>" & System.Configuration.ConfigurationSettings.AppSettings("MailManagerDynamicTextFontSize") & "</MailManagerDynamicTextFontSize>" & vbCrLf
        strXmlMailManager = strXmlMailManager & "<MailManagerDynamicTextFontColor>" & System.Configuration.ConfigurationSettings.AppSettings("MailManagerDynamicTextFontColor") & "</MailManagerDynamicTextFontColor>" & vbCrLf
        strXmlMailManager = strXmlMailManager & "<MailManagerTopBottomRowColor>" & System.Configuration.ConfigurationSettings.AppSettings("MailManagerTopBottomRowColor") & "</MailManagerTopBottomRowColor>" & vbCrLf
        strXmlMailManager = strXmlMailManager & "<MailManagerAreaColor>" & System.Configuration.ConfigurationSettings.AppSettings("MailManagerAreaColor") & "</MailManagerAreaColor>" & vbCrLf
        strXmlMailManager = strXmlMailManager & "<MailManagerBorderColor>" & System.Configuration.ConfigurationSettings.AppSettings("MailManagerBorderColor") & "</MailManagerBorderColor>" & vbCrLf
        strXmlMailManager = strXmlMailManager & "<MailManagerLineColor>" & System.Configuration.ConfigurationSettings.AppSettings("MailManagerLineColor") & "</MailManagerLineColor>" & vbCrLf
        strXmlMailManager = strXmlMailManager & "<ConfirmMSGBackColor>" & System.Configuration.ConfigurationSettings.AppSettings("ConfirmMSGBackColor") & "</ConfirmMSGBackColor>" & vbCrLf
        strXmlMailManager = strXmlMailManager & "<ConfirmMSGTextColor>" & System.Configuration.ConfigurationSettings.AppSettings("ConfirmMSGTextColor") & "</ConfirmMSGTextColor>" & vbCrLf
        strXmlMailManager = strXmlMailManager & "<ConfirmMSGFontName>" & System.Configuration.ConfigurationSettings.AppSettings("ConfirmMSGFontName") & "</ConfirmMSGFontName>" & vbCrLf
        strXmlMailManager = strXmlMailManager & "<ConfirmMSGFontSize>" & System.Configuration.ConfigurationSettings.AppSettings("ConfirmMSGFontSize") & "</ConfirmMSGFontSize>" & vbCrLf
        strXmlMailManager = strXmlMailManager & "<MailManagerDynamicLinksColor>" & System.Configuration.ConfigurationSettings.AppSettings("MailManagerDynamicLinksColor") & "</MailManagerDynamicLinksColor>" & vbCrLf
        ' CreateFolder returns only status elements for the folder actions that were posted, or
        ' nothing when no folder field was filled in.
        strXmlMailManager = strXmlMailManager & CreateFolder() & vbCrLf
        ' A non-empty first name is the signal that the add-contact form was posted; AddContacts
        ' returns "yes" when the primary email already exists as a contact id, and any other
        ' result is reported as an add.
        If Not (Request.Form("txtFirstName") = "") Then
            objReturnMSG = AddContacts()
            If objReturnMSG = "yes" Then
                strXmlMailManager = strXmlMailManager & "<ContactExists>yes</ContactExists>" & vbCrLf
            Else
                strXmlMailManager = strXmlMailManager & "<ContactAdded>yes</ContactAdded>" & vbCrLf
            End If
        End If
        ' Creates an empty address book for a user who has none, so the removal and display steps
        ' below have a file to load.
        CheckForXMLFile()
        ' Removal is driven by the query string; the ContactRemoved marker is written whether or
        ' not a contact with the given email was found.
        If Request.QueryString("option") = "remove" Then
            RemoveContact()
            strXmlMailManager = strXmlMailManager & "<ContactRemoved>yes</ContactRemoved>" & vbCrLf
        End If
        ' Folder list, contacts and selected contact details are appended last so they reflect the
        ' changes made above on this same request.
        strXmlMailManager = strXmlMailManager & DisplayFolders() & vbCrLf
        strXmlMailManager = strXmlMailManager & DisplayContacts() & vbCrLf
        strXmlMailManager = strXmlMailManager & ContactDetails() & vbCrLf
        strXmlMailManager = strXmlMailManager & "</MailManager>" & vbCrLf
        ' The XML is complete only after the closing MailManager tag, so it is assigned to the
        ' control here and not earlier.
        XmlMailManager.DocumentContent = strXmlMailManager
        ' The transform path is Languages/<language>/MailManager.xslt; with no session language,
        ' no transform source is set by this code.
        If Not (Session("Language") = "") Then
            XmlMailManager.TransformSource = "Languages/" + Session("Language") + "/MailManager.xslt"
        End If
        strXmlMailManager = Nothing
        GC.Collect()
    End Sub
    ''' <summary>
    ''' Builds the per-user file path from the session user name, the same way every other method
    ''' here does, so they all read and write the same file.
    ''' </summary>
    Private Sub CheckForXMLFile()
        Dim XMLFileName As Object
        XMLFileName = Me.Server.MapPath("AddressBook") + "/" & Me.Session.Item("User_Name") & ".xml"
        If Not (System.IO.File.Exists(XMLFileName)) Then
            Dim objFStream As System.IO.FileStream
            objFStream = System.IO.File.Create(XMLFileName)
            Dim b() As Byte
            ' UTF7Encoding with optional characters allowed writes every character of this markup
            ' directly, so the bytes are plain ASCII and XmlDocument.Load reads them as an
            ' AddressBook root with no contacts.
            b = (New System.Text.UTF7Encoding(True)).GetBytes("<AddressBook>" & vbCrLf & "</AddressBook>")
            objFStream.Write(b, 0, b.Length)
            objFStream.Close()
            objFStream = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Performs up to three independent IMAP mailbox actions (create, rename, delete), each
    ''' triggered by its own non-empty form field, on one IMAP object whose connection settings are
    ''' set again before each action; status elements from every action that ran are joined into the
    ''' return value.
    ''' </summary>
    Public Function CreateFolder()
        Dim txtHiddenDeleteFolderName
        Dim txtHiddenNewFolderName
        Dim txtHiddenFolderName
        Dim txtFolderName
        Dim errorMSG
        ' Trimming means a name made only of spaces counts as empty, so no mailbox is created for
        ' it.
        txtFolderName = Trim(Request.Form("txtFolderName"))
        ' Create Mail Box
        Dim objIMAP As ADVIMAP4Lib.IMAP4
        objIMAP = New ADVIMAP4Lib.IMAP4
        ' The empty Then branch is how the code skips the create step when no folder name was
        ' posted.
        If txtFolderName = "" Then
        Else
            objIMAP.ServerName = Session("IMAP4ServerName")
            objIMAP.Port = System.Configuration.ConfigurationSettings.AppSettings("IMAP4Port")
            objIMAP.Timeout = System.Configuration.ConfigurationSettings.AppSettings("IMAP4Timeout")
            objIMAP.UserName = Session("User_Name")
            objIMAP.Password = Session("Password")
            objIMAP.MailBoxName = txtFolderName
            objIMAP.Create()
            ' An IsError value of 1 means the create failed; the server's reason is passed on
            ' inside ErrorMSG for the page to show.
            If objIMAP.IsError = 1 Then
                errorMSG = errorMSG & "<ErrorMSG>" & objIMAP.ErrorReason & "</ErrorMSG>" & vbCrLf
                errorMSG = errorMSG & "<folderCreated>no</folderCreated>" & vbCrLf
            Else
                errorMSG = errorMSG & "<folderCreated>yes</folderCreated>" & vbCrLf
                ' After a successful change, this script reloads the first two frames of the top
                ' window so the header and mailbox list show the new folder state.
                Response.Write("<script language=javascript>top.frames[0].location = 'RightHeader.aspx';top.frames[1].location = 'Mailboxes.aspx';</script>")
            End If
        End If
        ' Rename Mail Box
        txtHiddenNewFolderName = Trim(Request.Form("txtHiddenNewFolderName"))
        If txtHiddenNewFolderName = "" Then
        Else
            ' The rename takes the current name from one hidden field and the new name from
            ' another; only the new name decides whether a rename is attempted.
            txtHiddenFolderName = Trim(Request.Form("txtHiddenFolderName"))
            objIMAP.ServerName = Session("IMAP4ServerName")
            objIMAP.Port = System.Configuration.ConfigurationSettings.AppSettings("IMAP4Port")
            objIMAP.Timeout = System.Configuration.ConfigurationSettings.AppSettings("IMAP4Timeout")
            objIMAP.UserName = Session("User_Name")
            objIMAP.Password = Session("Password")
            objIMAP.MailBoxName = txtHiddenFolderName
            objIMAP.NewMailBoxName = txtHiddenNewFolderName
            objIMAP.Rename()
            ' Same error test as for create; each action appends its own yes or no element, so one
            ' request can report several outcomes.
            If objIMAP.IsError = 1 Then
                errorMSG = errorMSG & "<ErrorMSG>" & objIMAP.ErrorReason & "</ErrorMSG>" & vbCrLf
                errorMSG = errorMSG & "<folderRenamed>no</folderRenamed>" & vbCrLf
            Else
                errorMSG = errorMSG & "<folderRenamed>yes</folderRenamed>" & vbCrLf
                Response.Write("<script language=javascript>top.frames[0].location = 'RightHeader.aspx'; top.frames[1].location = 'Mailboxes.aspx'; </script>")
            End If
        End If
        ' Delete Mail Box
        txtHiddenDeleteFolderName = Trim(Request.Form("txtHiddenDeleteFolderName"))
        ' Delete is tried last, so if a single post names a folder for rename and delete, the
        ' rename happens first.
        If txtHiddenDeleteFolderName = "" Then
        Else
            objIMAP.ServerName = Session("IMAP4ServerName")
            objIMAP.Port = System.Configuration.ConfigurationSettings.AppSettings("IMAP4Port")
            objIMAP.Timeout = System.Configuration.ConfigurationSettings.AppSettings("IMAP4Timeout")
            objIMAP.UserName = Session("User_Name")
            objIMAP.Password = Session("Password")
            objIMAP.MailBoxName = txtHiddenDeleteFolderName
            objIMAP.Delete()
            If objIMAP.IsError = 1 Then
                errorMSG = errorMSG & "<ErrorMSG>" & objIMAP.ErrorReason & "</ErrorMSG>" & vbCrLf
                errorMSG = errorMSG & "<folderDeleted>no</folderDeleted>" & vbCrLf
            Else
                errorMSG = errorMSG & "<folderDeleted>yes</folderDeleted>" & vbCrLf
                Response.Write("<script language=javascript>top.frames[0].location = 'RightHeader.aspx';top.frames[1].location = 'Mailboxes.aspx';</script>")
            End If
        End If

        ' When no action ran, errorMSG was never set and the function returns Nothing, which
        ' Page_Load concatenates as an empty string.
        CreateFolder = errorMSG
        objIMAP = Nothing
    End Function
    ''' <summary>
    ''' Lists the user's mailboxes over IMAP and returns a MailboxList element with one Mailbox
    ''' entry per folder, or an ErrorMSG element if the listing fails.
    ''' </summary>
    Public Function DisplayFolders()
        Dim strFolders As Object
        strFolders = ""

        Dim mailBoxes
        Dim objIMAP As ADVIMAP4Lib.IMAP4
        objIMAP = New ADVIMAP4Lib.IMAP4
        objIMAP.ServerName = Session("IMAP4ServerName")
        objIMAP.Port = System.Configuration.ConfigurationSettings.AppSettings("IMAP4Port")
        objIMAP.Timeout = System.Configuration.ConfigurationSettings.AppSettings("IMAP4Timeout")
        objIMAP.UserName = Session("User_Name")
        objIMAP.Password = Session("Password")
        ' The IMAP LIST wildcard "%" matches names at one hierarchy level only, so folders nested
        ' under another folder are not returned.
        objIMAP.WildCard = "%"
        Dim objFolder As Object
        mailBoxes = objIMAP.List()
        ' Any non-zero IsError value counts as a failure here, and the error replaces the whole
        ' list.
        If (objIMAP.IsError) Then
            strFolders = strFolders & "<ErrorMSG>" & objIMAP.ErrorReason & "</ErrorMSG>" & vbCrLf
        Else
            strFolders = strFolders & "<MailboxList>" & vbCrLf
            ' Every folder produces a Mailbox element, but the special folders tested below leave
            ' it empty, so the XSLT sees them as entries with no name or count.
            For Each objFolder In mailBoxes
                strFolders = strFolders & "<Mailbox>" & vbCrLf
                objIMAP.MailBoxName = objFolder.Name
                Dim objStatus As Object
                ' Examine is called once per folder to get its status; Exists gives the number of
                ' messages in that folder.
                objStatus = objIMAP.Examine
                ' Only the INBOX test lower-cases the folder name, so a server name of "INBOX"
                ' matches a setting of "inbox"; the Deleted, Drafts and SentItems names must match
                ' their settings exactly, case included.
                If Not (LCase(objFolder.Name) = System.Configuration.ConfigurationSettings.AppSettings("INBOX")) And Not (objFolder.Name = System.Configuration.ConfigurationSettings.AppSettings("Deleted")) And Not (objFolder.Name = System.Configuration.ConfigurationSettings.AppSettings("Drafts")) And Not (objFolder.Name = System.Configuration.ConfigurationSettings.AppSettings("SentItems")) Then
                    ' Escape turns characters such as & and < in a folder name into entities, so a
                    ' name like "A&B" cannot break the XML being built.
                    strFolders = strFolders & "<MailboxName>" & System.Security.SecurityElement.Escape(CStr(objFolder.Name)) & "</MailboxName>" & vbCrLf
                    strFolders = strFolders & "<MailsCount>" & objStatus.Exists & "</MailsCount>" & vbCrLf
                End If
                strFolders = strFolders & "</Mailbox>" & vbCrLf
            Next
            strFolders = strFolders & "</MailboxList>" & vbCrLf
        End If

        DisplayFolders = strFolders
        objIMAP = Nothing
    End Function
    ''' <summary>
    ''' Returns the whole address book (the AddressBook element and all its Contact children) as
    ''' markup, to be embedded directly in the page XML.
    ''' </summary>
    Public Function DisplayContacts()
        Dim strFilePath, strXMLFile
        strFilePath = Server.MapPath("AddressBook")
        strXMLFile = strFilePath & "/" & Session("User_Name") & ".xml"
        Dim XMLDoc As System.Xml.XmlDocument
        XMLDoc = New System.Xml.XmlDocument
        ' If fails meens no mails are found
        Try
            ' If the file cannot be loaded, a script sends the browser back to Default.aspx; the
            ' document stays empty, so InnerXml returns an empty string.
            XMLDoc.Load(strXMLFile)
        Catch
            Response.Write("<script language=javascript>top.location = 'Default.aspx';</script>")
        End Try
        DisplayContacts = XMLDoc.InnerXml
    End Function

    ''' <summary>
    ''' Adds one contact built from the posted form to the user's address book, unless a contact
    ''' with the same primary email already exists; returns "yes" for an existing email and Nothing
    ''' otherwise.
    ''' </summary>
    Public Function AddContacts()
        Dim outPutMSG
        Dim strFilePath, strXMLFile
        strFilePath = Server.MapPath("AddressBook")
        strXMLFile = strFilePath & "/" & Session("User_Name") & ".xml"
        ' Outside a postback nothing is read or written and the function returns Nothing.
        If Page.IsPostBack Then
            Dim XMLDoc As System.Xml.XmlDocument
            XMLDoc = New System.Xml.XmlDocument
            ' If fails meens no mails are found
            Try
                XMLDoc.Load(strXMLFile)
            Catch
                Response.Write("<script language=javascript>top.location = 'Default.aspx';</script>")
            End Try
            ' The duplicate check loads the file again on its own, so it sees the file as saved on
            ' disk, not this in-memory copy.
            outPutMSG = CheckExistingRecord()
            If outPutMSG <> "yes" Then
                Dim Contact, Mobiles, Pagers, Faxes, Emails, Phones As System.Xml.XmlElement
                Contact = XMLDoc.CreateElement("Contact")
                ' The id is set to the primary email even when that field is empty; removal,
                ' lookup and the duplicate check all match contacts by this attribute.
                Contact.SetAttribute("id", Request.Form("txtPrimaryEmail"))
                ' Each fixed field becomes a child element only when it was filled in, so missing
                ' fields leave no empty tags.
                If Request.Form("txtFirstName") <> "" Then
                    Dim FirstName As System.Xml.XmlElement
                    FirstName = XMLDoc.CreateElement("FirstName")
                    FirstName.InnerText = Request.Form("txtFirstName")
                    Contact.AppendChild(FirstName)
                End If
                If Request.Form("txtLastName") <> "" Then
                    Dim LastName As System.Xml.XmlElement
                    LastName = XMLDoc.CreateElement("LastName")
                    LastName.InnerText = Request.Form("txtLastName")
                    Contact.AppendChild(LastName)
                End If
                If Request.Form("txtPrimaryEmail") <> "" Then
                    Dim PrimaryEmail As System.Xml.XmlElement
                    PrimaryEmail = XMLDoc.CreateElement("PrimaryEmail")
                    PrimaryEmail.InnerText = Request.Form("txtPrimaryEmail")
                    Contact.AppendChild(PrimaryEmail)
                End If
                If Request.Form("txtAddress") <> "" Then
                    Dim Address As System.Xml.XmlElement
                    Address = XMLDoc.CreateElement("Address")
                    Address.InnerText = Request.Form("txtAddress")
                    Contact.AppendChild(Address)
                End If
                If Request.Form("txtCompany") <> "" Then
                    Dim Company As System.Xml.XmlElement
                    Company = XMLDoc.CreateElement("Company")
                    Company.InnerText = Request.Form("txtCompany")
                    Contact.AppendChild(Company)
                End If
                'Element's Dynamic Values
                Dim cc, AddMoreLength
                ' Defaults to -1 so that, without a numeric AddMoreLength cookie, no index passes
                ' the limit and no extra rows are added.
                AddMoreLength = -1
                If Not (Request.Cookies("AddMoreLength") Is Nothing) AndAlso IsNumeric(Request.Cookies("AddMoreLength").Value) Then
                    AddMoreLength = CDbl(Request.Cookies("AddMoreLength").Value)
                End If
                Mobiles = XMLDoc.CreateElement("Mobiles")
                Pagers = XMLDoc.CreateElement("Pagers")
                Faxes = XMLDoc.CreateElement("Faxes")
                Emails = XMLDoc.CreateElement("Emails")
                Phones = XMLDoc.CreateElement("Phones")
                ' Each posted row has a type select and a text box; the select value picks the
                ' element: 0 Email, 1 Phone, 2 Mobile, 3 Pager, 4 Fax. Any other value skips the
                ' row.
                For Each cc In AddMoreIndexes(AddMoreLength)
                    If Request.Form("selAddMore" & cc) = "2" Then
                        Dim Mobile As System.Xml.XmlElement
                        Mobile = XMLDoc.CreateElement("Mobile")
                        Mobile.InnerText = Request.Form("txtAddMore" & cc)
                        Mobiles.AppendChild(Mobile)
                        ' Appending a container that is already a child moves it to the end, so
                        ' each container appears once, placed in the order of its last added item;
                        ' containers with no items are never attached.
                        Contact.AppendChild(Mobiles)
                    ElseIf Request.Form("selAddMore" & cc) = "3" Then
                        Dim Pager As System.Xml.XmlElement
                        Pager = XMLDoc.CreateElement("Pager")
                        Pager.InnerText = Request.Form("txtAddMore" & cc)
                        Pagers.AppendChild(Pager)
                        Contact.AppendChild(Pagers)
                    ElseIf Request.Form("selAddMore" & cc) = "4" Then
                        Dim Fax As System.Xml.XmlElement
                        Fax = XMLDoc.CreateElement("Fax")
                        Fax.InnerText = Request.Form("txtAddMore" & cc)
                        Faxes.AppendChild(Fax)
                        Contact.AppendChild(Faxes)
                    ElseIf Request.Form("selAddMore" & cc) = "0" Then
                        Dim Email As System.Xml.XmlElement
                        Email = XMLDoc.CreateElement("Email")
                        Email.InnerText = Request.Form("txtAddMore" & cc)
                        Emails.AppendChild(Email)
                        Contact.AppendChild(Emails)
                    ElseIf Request.Form("selAddMore" & cc) = "1" Then
                        Dim Phone As System.Xml.XmlElement
                        Phone = XMLDoc.CreateElement("Phone")
                        Phone.InnerText = Request.Form("txtAddMore" & cc)
                        Phones.AppendChild(Phone)
                        Contact.AppendChild(Phones)
                    End If
                Next cc
                Dim root As System.Xml.XmlElement
                root = XMLDoc.DocumentElement
                ' New contacts always become direct children of the root, which RemoveContact
                ' relies on when it removes them from the root.
                root.AppendChild(Contact)
                ' Saving rewrites the whole file with the updated document.
                XMLDoc.Save(strXMLFile)
            End If
        End If
        AddContacts = outPutMSG
    End Function
    ''' <summary>
    ''' Collects the numeric suffixes of posted selAddMore&lt;n&gt; fields that are no larger than
    ''' upperBound, sorted ascending, so extra rows are added in index order whatever order the form
    ''' keys came in.
    ''' </summary>
    Private Function AddMoreIndexes(ByVal upperBound As Double) As System.Collections.ArrayList
        Dim indexes As New System.Collections.ArrayList
        Dim formKey As String
        For Each formKey In Request.Form.AllKeys
            ' Keys must be 11 to 19 characters long and start with "selAddMore" in any letter
            ' case, which leaves a suffix of 1 to 9 characters.
            If Not (formKey Is Nothing) AndAlso formKey.Length > 10 AndAlso formKey.Length < 20 AndAlso String.Compare(formKey, 0, "selAddMore", 0, 10, True) = 0 Then
                Dim indexText As String = formKey.Substring(10)
                Dim digitsOnly As Boolean = True
                Dim ch As Char
                For Each ch In indexText
                    ' Only ASCII digits are accepted; with at most nine of them the value stays
                    ' below Integer's maximum, so CInt below cannot overflow.
                    If ch < "0"c OrElse ch > "9"c Then digitsOnly = False
                Next
                If digitsOnly Then
                    Dim index As Integer = CInt(indexText)
                    ' The round-trip check rejects leading zeros: for "selAddMore01", CStr(1) is
                    ' "1", not "01", so that key is skipped. With upperBound 3, keys selAddMore0,
                    ' selAddMore2 and selAddMore5 give [0, 2].
                    If CStr(index) = indexText AndAlso index <= upperBound Then indexes.Add(index)
                End If
            End If
        Next
        indexes.Sort()
        Return indexes
    End Function
    ''' <summary>
    ''' Deletes every contact whose id equals the trimmed email query value and saves the file, even
    ''' when nothing matched.
    ''' </summary>
    Private Sub RemoveContact()
        Dim strFilePath, strXMLFile
        strFilePath = Server.MapPath("AddressBook")
        strXMLFile = strFilePath & "/" & Session("User_Name") & ".xml"
        If Request.QueryString("option") = "remove" Then
            Dim XMLDoc As New System.Xml.XmlDocument
            Try
                XMLDoc.Load(strXMLFile)
            Catch
                Response.Write("<script language=javascript>top.location = 'Default.aspx';</script>")
            End Try
            Dim EmailID
            ' Trimming applies here but not in ContactDetails, so an email with surrounding spaces
            ' can still be removed but not shown.
            EmailID = Trim(Request.QueryString("email"))
            Dim contactAdd As System.Xml.XmlElement
            Dim contactNode As System.Xml.XmlNode
            contactAdd = XMLDoc.DocumentElement
            Dim nodeList As System.Xml.XmlNodeList = XMLDoc.SelectNodes("//Contact")
            If Not (nodeList Is Nothing) Then
                For Each contactNode In nodeList
                    ' The match is exact and case-sensitive against the id attribute that
                    ' AddContacts sets on every contact.
                    If (contactNode.Attributes.GetNamedItem("id").Value = EmailID) Then
                        ' Removal goes through the root element, which works because AddContacts
                        ' appends each contact directly under the root.
                        contactAdd.RemoveChild(contactNode)
                    End If
                Next contactNode
            End If
            XMLDoc.Save(strXMLFile)
        End If
    End Sub
    ''' <summary>
    ''' Returns "yes" when any stored contact id equals the posted primary email, and Nothing
    ''' otherwise.
    ''' </summary>
    Public Function CheckExistingRecord()
        Dim strFilePath
        Dim strXMLFile
        Dim EmailID
        Dim returnMSG

        strFilePath = Server.MapPath("AddressBook")
        strXMLFile = strFilePath & "/" & Session("User_Name") & ".xml"
        Dim XMLDoc As System.Xml.XmlDocument
        Dim Contact As System.Xml.XmlNode
        Dim Contacts As System.Xml.XmlNodeList
        XMLDoc = New System.Xml.XmlDocument
        ' If fails meens no mails are found
        Try
            XMLDoc.Load(strXMLFile)
        Catch
            Response.Write("<script language=javascript>top.location = 'Default.aspx';</script>")
        End Try
        EmailID = Request.Form("txtPrimaryEmail")
        Contacts = XMLDoc.SelectNodes("//Contact")
        If Not (Contacts Is Nothing) Then
            For Each Contact In Contacts
                ' An empty posted email also matches a stored contact whose id was saved empty, so
                ' a second contact with no primary email is reported as existing.
                If (Contact.Attributes.GetNamedItem("id").Value = EmailID) Then
                    returnMSG = "yes"
                End If
            Next Contact
        End If
        CheckExistingRecord = returnMSG
    End Function
    ''' <summary>
    ''' When an email is given in the query string, returns that contact wrapped in RequiredContact
    ''' with every field tag renamed with a Req prefix, so the XSLT can tell the detail view apart
    ''' from the full contact list; returns Nothing otherwise.
    ''' </summary>
    Public Function ContactDetails()
        Dim contactNode As System.Xml.XmlNode
        Dim nodeList As System.Xml.XmlNodeList
        Dim DesiredNode
        Dim XmlOutput
        Dim XMLFile, XMLFilePath
        Dim ContactEmail
        Dim XMLDoc As System.Xml.XmlDocument
        If Not (Request.QueryString("email") = "") Then
            XMLFilePath = Server.MapPath("AddressBook")
            XMLFile = XMLFilePath & "/" & Session("User_Name") & ".xml"
            XMLDoc = New System.Xml.XmlDocument
            Try
                XMLDoc.Load(XMLFile)
            Catch
                Response.Write("<script language=javascript>top.location = 'Default.aspx';</script>")
            End Try
            ContactEmail = Request.QueryString("email")
            nodeList = XMLDoc.SelectNodes("//Contact")
            If Not (nodeList Is Nothing) Then
                For Each contactNode In nodeList
                    ' If several contacts share the id, each match overwrites DesiredNode, so only
                    ' the last one is returned.
                    If (contactNode.Attributes.GetNamedItem("id").Value = ContactEmail) Then
                        DesiredNode = "<RequiredContact>" & vbCrLf
                        ' The pattern keeps "<" or "</" and adds the prefix, so opening and
                        ' closing tags both change; text content is escaped in InnerXml, so a
                        ' literal "<FirstName" typed into a field is not touched.
                        XmlOutput = System.Text.RegularExpressions.Regex.Replace(contactNode.InnerXml, "(</?)FirstName", "$1ReqFirstName")
                        XmlOutput = System.Text.RegularExpressions.Regex.Replace(XmlOutput, "(</?)LastName", "$1ReqLastName")
                        XmlOutput = System.Text.RegularExpressions.Regex.Replace(XmlOutput, "(</?)PrimaryEmail", "$1ReqPrimaryEmail")
                        XmlOutput = System.Text.RegularExpressions.Regex.Replace(XmlOutput, "(</?)Address", "$1ReqAddress")
                        XmlOutput = System.Text.RegularExpressions.Regex.Replace(XmlOutput, "(</?)Company", "$1ReqCompany")
                        ' Exact replacement renames only the Email item tags; the Emails container
                        ' keeps its name, and ReqPrimaryEmail, already renamed above, does not
                        ' contain "<Email>".
                        XmlOutput = Replace(XmlOutput, "<Email>", "<ReqEmail>")
                        XmlOutput = Replace(XmlOutput, "</Email>", "</ReqEmail>")
                        ' This pattern also hits the container, because "<Phones" starts with
                        ' "<Phone": "<Phones><Phone>1</Phone></Phones>" becomes
                        ' "<ReqPhones><ReqPhone>1</ReqPhone></ReqPhones>". Mobiles, Pagers and
                        ' Faxes are renamed the same way below.
                        XmlOutput = System.Text.RegularExpressions.Regex.Replace(XmlOutput, "(</?)Phone", "$1ReqPhone")
                        XmlOutput = System.Text.RegularExpressions.Regex.Replace(XmlOutput, "(</?)Mobile", "$1ReqMobile")
                        XmlOutput = System.Text.RegularExpressions.Regex.Replace(XmlOutput, "(</?)Pager", "$1ReqPager")
                        XmlOutput = System.Text.RegularExpressions.Regex.Replace(XmlOutput, "(</?)Fax", "$1ReqFax")
                        DesiredNode = DesiredNode & XmlOutput & vbCrLf
                        DesiredNode = DesiredNode & "</RequiredContact>"
                    End If
                Next contactNode
            End If
        End If
        ContactDetails = DesiredNode
    End Function
End Class
End Namespace
