' Holds the page code for index.aspx. On Init it writes a diagnostic snapshot of the request to
' the global log: user agent, host name, host address and every header, with credential headers
' masked. Contacts_CSV_to_XML turns a semicolon-separated contacts file into an XML document. That
' document has one default group, and each contact holds a BuddyInfo child. The finished document
' is sent back as a download. The two routines share no state.
Imports HelpersObnorelPublic.InOut
Imports System.Xml

Imports HelpersObnorelPublic.XML.XmlBuilder
Imports HelpersObnorelPublic.Common

Imports si = HelpersObnorelPublic.Common.StringExtensions

Public Class index
    Inherits System.Web.UI.Page

    Private Sub index_Init(sender As Object, e As EventArgs) Handles Me.Init

        Dim hd As System.Collections.Specialized.NameValueCollection = Request.Headers

        Dim cDbg As New Text.StringBuilder

        With cDbg
            .AppendLine("UserAgent:")
            .AppendLine(Request.UserAgent)
            .AppendLine("UserHostName:")
            .AppendLine(Request.UserHostName)
            .AppendLine("UserHostAddress:")
            .AppendLine(Request.UserHostAddress)


            .AppendLine("Headers:")
            ' Headers are walked by index, and each key is lowercased before matching, so the
            ' three credential-bearing headers are masked whatever their casing.
            For i = 0 To hd.Keys.Count - 1
                Dim headerValue As String = hd(i)
                Select Case LCase(hd.Keys(i))
                    Case "authorization", "proxy-authorization", "cookie"
                        headerValue = "***"
                End Select
                .AppendFormat("{0}{1}{2}", hd.Keys(i), vbTab, headerValue)
                .AppendLine()
            Next
        End With

        ' The collected text becomes the message of a new Exception, the form Log.Global accepts
        ' together with a source label.
        Dim xE As New System.Exception(cDbg.ToString)


        HelpersAutoprov.Log.Global(xE, "MasterSync.Index_Init()")

    End Sub

    Private Sub Contacts_CSV_to_XML()

        ' These flags are written into the XML as "0" or "1" through ToString.
        Dim groupPersistent As Integer = 0
        Dim groupReadOnly As Integer = 1
        Dim groupExpanded As Integer = 1
        Dim contactPersistent As Integer = 0
        Dim contactReadOnly As Integer = 1


        Dim cDir As String = "C:\NinjaAutoprovAppData\logs"
        Dim cFile As String = "contacts2.csv"

        Dim cPath As String = IO.Path.Combine(cDir, cFile)

        Dim xE As New System.Exception

        Dim cCSV As String = HelpersObnorelPublic.InOut.FileToString(cPath, xE)

        Dim xXML As XmlDocument = HelpersObnorelPublic.XML.XmlBuilder.XmlInitXmlDoc("Contacts")

        Dim cDefGrpAttributList As New List(Of XmlNodeAttribute)
        With cDefGrpAttributList
            .Add(New XmlNodeAttribute("ID", "{00000000-0000-0000-0001-000000000001}"))
            .Add(New XmlNodeAttribute("Persistent", groupPersistent.ToString))
            .Add(New XmlNodeAttribute("ReadOnly", groupReadOnly.ToString))
            .Add(New XmlNodeAttribute("Expanded", groupExpanded.ToString))
            .Add(New XmlNodeAttribute("Designation", ""))
        End With
        ' The default group with its fixed ID is appended under the document's second child node.
        ' Every contact below is placed inside that group.
        Dim xDefGroupRoot As XmlNode = XmlAppendNode(xXML, xXML.ChildNodes(1), "Group", cDefGrpAttributList, "")

        ' Lines are split on Environment.NewLine. A file whose line endings differ from it stays a
        ' single line, which then fails the five-field check.
        Dim lines() As String = Split(cCSV, Environment.NewLine)

        For Each line In lines
            If Not String.IsNullOrEmpty(line) Then
                Dim fields = Split(line, ";")

                ' Only lines with exactly five semicolon-separated fields become contacts.
                ' "A;B;0301234;a@b;e1" qualifies, while a line with a sixth field, or with a ';'
                ' inside a value, is skipped silently.
                If fields.Length = 5 Then

                    Dim fname As String = fields(0)
                    Dim sname As String = fields(1)
                    Dim phone As String = fields(2)
                    Dim mail As String = fields(3)
                    Dim entity As String = fields(4)

                    If Not String.IsNullOrEmpty(phone) Then
                        ' A leading 0 is replaced by +49, so "0301234" becomes "+49301234".
                        ' Numbers starting with + or any other digit pass unchanged.
                        If phone.StartsWith("0") Then
                            phone = String.Format("+49{0}", phone.Substring(1))
                        End If
                    End If

                    Dim contactAttributes As New List(Of XmlNodeAttribute)
                    With contactAttributes
                        ' Each contact gets a fresh ID from NewGUID_Registry, so running twice
                        ' gives the same rows different IDs.
                        .Add(New XmlNodeAttribute("ID", HelpersObnorelPublic.Common.NewGUID_Registry))
                        .Add(New XmlNodeAttribute("Persistent", contactPersistent.ToString))

                        .Add(New XmlNodeAttribute("ReadOnly", contactReadOnly.ToString))

                        .Add(New XmlNodeAttribute("FirstName", fname))
                        .Add(New XmlNodeAttribute("Lastname", sname))
                        .Add(New XmlNodeAttribute("Company", ""))
                        .Add(New XmlNodeAttribute("Position", ""))
                        .Add(New XmlNodeAttribute("Email", mail))
                        .Add(New XmlNodeAttribute("WebSite", ""))
                        .Add(New XmlNodeAttribute("Street", ""))
                        .Add(New XmlNodeAttribute("Zip", ""))
                        .Add(New XmlNodeAttribute("City", ""))
                        .Add(New XmlNodeAttribute("Country", ""))
                        .Add(New XmlNodeAttribute("SDI", "0"))
                        .Add(New XmlNodeAttribute("Phone1", phone))
                        .Add(New XmlNodeAttribute("Phone2", ""))
                        .Add(New XmlNodeAttribute("Phone3", ""))
                        .Add(New XmlNodeAttribute("Remark", ""))
                    End With
                    Dim xnContact As XmlNode = XmlAppendNode(xXML, xDefGroupRoot, "ContactItem", contactAttributes, "")

                    Dim buddyInfoAttributes As New List(Of XmlNodeAttribute)
                    With buddyInfoAttributes
                        .Add(New XmlNodeAttribute("Entity", entity))
                        .Add(New XmlNodeAttribute("AccountSlot", "0"))
                        .Add(New XmlNodeAttribute("IsPresenceRelevant", "1"))
                    End With
                    ' The fifth CSV field goes into BuddyInfo as Entity, with a fixed account slot
                    ' of 0 and presence relevance of 1.
                    XmlAppendNode(xXML, xnContact, "BuddyInfo", buddyInfoAttributes, "")

                End If
            End If
        Next

        ' The whole document is sent to the client as a download named from "contacts".
        XmlResponseToDownload(xXML, "contacts")


    End Sub



End Class
