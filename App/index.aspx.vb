Imports HelpersObnorelPublic.InOut
Imports System.Xml

Imports HelpersObnorelPublic.XML.XmlBuilder
Imports HelpersObnorelPublic.Common

Imports si = HelpersObnorelPublic.Common.StringExtensions

Public Class index
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Every request to this page only logs the client and header details; nothing is written to
    ''' the response here.
    ''' </summary>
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
            ' Header names are compared in lower case, so credential headers are masked however
            ' the client spells them. Add any further sensitive header to the Case list so its
            ' value never reaches the log.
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

        ' The text is carried as an exception message because the global logger takes an
        ' exception.
        Dim xE As New System.Exception(cDbg.ToString)


        HelpersAutoprov.Log.Global(xE, "MasterSync.Index_Init()")

    End Sub

    ''' <summary>
    ''' Builds one contact group from a fixed CSV file. Each line must have exactly five
    ''' semicolon-separated fields: first name, last name, phone, email and entity. Empty lines and
    ''' lines with any other field count are skipped silently, and quoted semicolons are not
    ''' handled.
    ''' </summary>
    Private Sub Contacts_CSV_to_XML()

        Dim c0 As Integer = 0 'Persistent
        Dim c1 As Integer = 1 'Readonly
        Dim c3 As Integer = 1 'Expanded
        Dim c4 As Integer = 0 'Persistent
        Dim c5 As Integer = 1 'Readonly


        Dim cDir As String = "C:\NinjaAutoprovAppData\logs"
        Dim cFile As String = "contacts2.csv"

        Dim cPath As String = IO.Path.Combine(cDir, cFile)

        Dim cFileP As String = cPath

        Dim xE As New System.Exception

        Dim cCSV As String = HelpersObnorelPublic.InOut.FileToString(cFileP, xE)

        Dim xXML As XmlDocument = HelpersObnorelPublic.XML.XmlBuilder.XmlInitXmlDoc("Contacts")

        Dim cDefGrpAttributList As New List(Of XmlNodeAttribute)
        With cDefGrpAttributList
            .Add(New XmlNodeAttribute("ID", "{00000000-0000-0000-0001-000000000001}"))
            .Add(New XmlNodeAttribute("Persistent", c0.ToString))
            .Add(New XmlNodeAttribute("ReadOnly", c1.ToString))
            .Add(New XmlNodeAttribute("Expanded", c3.ToString))
            .Add(New XmlNodeAttribute("Designation", ""))
        End With
        ' Index 1 assumes the new document's root element is its second child node.
        Dim xDefGroupRoot As XmlNode = XmlAppendNode(xXML, xXML.ChildNodes(1), "Group", cDefGrpAttributList, "")

        ' Lines are split on Environment.NewLine, so a file with bare line feeds reads as one line
        ' and fails the five-field check.
        Dim cc() As String = Split(cCSV, Environment.NewLine)

        For Each c In cc
            If Not String.IsNullOrEmpty(c) Then
                Dim fields = Split(c, ";")

                If fields.Length = 5 Then

                    Dim fname As String = fields(0)
                    Dim sname As String = fields(1)
                    Dim pho As String = fields(2)
                    Dim mail As String = fields(3)
                    Dim entit As String = fields(4)

                    If Not String.IsNullOrEmpty(pho) Then
                        ' Only a leading zero is replaced, for example 01701234567 becomes
                        ' +491701234567. Numbers starting with + and empty phones are kept as they
                        ' are.
                        If pho.StartsWith(CStr(0)) Then
                            pho = String.Format("+49{0}", pho.Substring(1))
                        End If
                    End If

                    Dim contactPeople As New List(Of XmlNodeAttribute)
                    With contactPeople
                        ' A new ID is made for every contact, so running this twice gives
                        ' different IDs for the same people.
                        .Add(New XmlNodeAttribute("ID", HelpersObnorelPublic.Common.NewGUID_Registry))
                        .Add(New XmlNodeAttribute("Persistent", c4.ToString))

                        .Add(New XmlNodeAttribute("ReadOnly", c5.ToString))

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
                        .Add(New XmlNodeAttribute("SDI", CStr(0)))
                        .Add(New XmlNodeAttribute("Phone1", pho))
                        .Add(New XmlNodeAttribute("Phone2", ""))
                        .Add(New XmlNodeAttribute("Phone3", ""))
                        .Add(New XmlNodeAttribute("Remark", ""))
                    End With
                    Dim xnContact As XmlNode = XmlAppendNode(xXML, xDefGroupRoot, "ContactItem", contactPeople, "")

                    Dim reg As New List(Of XmlNodeAttribute)
                    With reg
                        .Add(New XmlNodeAttribute("Entity", entit))
                        .Add(New XmlNodeAttribute("AccountSlot", CStr(0)))
                        .Add(New XmlNodeAttribute("IsPresenceRelevant", CStr(1)))
                    End With
                    Dim xNtry As XmlNode = XmlAppendNode(xXML, xnContact, "BuddyInfo", reg, "")

                End If
            End If
        Next

        XmlResponseToDownload(xXML, "contacts")


    End Sub



End Class
