' Handles the service requests sent to svc.aspx during page Init. It reads the license object from
' application state and asks HelpersAutoprov.Service for the request's service type. It then
' either sets the license entry to True or runs a master sync. The sync feeds the raw request body
' to MasterSync and streams the reply back using the license's salt key.
Imports HelpersAutoprov
Imports AutoprovLibs
Imports AutoprovLibs.v2.Structures

Imports HelpersObnorelPublic.InOut

Imports HelpersObnorelPublic.Data
Imports HelpersObnorelPublic.Common

Imports System.Xml
Imports System.IO

Imports AutoprovLibs.v2
Imports AutoprovLibs.v2.Structures.Sync

Imports si = HelpersObnorelPublic.Common.StringExtensions

Public Class SyncServicePage
    Inherits System.Web.UI.Page

    Private Sub svc_Init(sender As Object, e As EventArgs) Handles Me.Init

        ' Application state returns Object, and this file does not set Option Strict, so the value
        ' is cast implicitly. A missing entry leaves xLicense as Nothing.
        Dim xLicense As ServerLicense.Lic = Application("AppVarName_License")

        Select Case HelpersAutoprov.Service.GetServiceType
            Case AutoprovSharedLibs.Enums.Services.ServiceType.RESET_LICENSE : HelpersAutoprov.Application.SetApplicationGlobalVariable("AppVarName_License", True)
            Case AutoprovSharedLibs.Enums.Services.ServiceType.MASTER_SYNC : ManageMasterSync(xLicense, Me.Request.InputStream)
        End Select


    End Sub


    Private Sub ManageMasterSync(ByVal xLicense As ServerLicense.Lic, ByVal requestInputStream As System.IO.Stream)

        ' MasterSync !
        Dim xResponse As Sync.SyncResponse = MasterSync.ReceiveSyncRequest(xLicense, requestInputStream)

        Dim xxd As XmlDocument = GenericToXML(Of Sync.SyncResponse)(xResponse, "root")


        ' The reply is written by MasterSync using the license's salt key.
        MasterSync.StreamSyncResponse(xResponse, xLicense.saltKey)

    End Sub

    Private Sub XXX()
        Dim xE As New System.Exception

        Dim bData As Byte() = FileToByteArray(xE, "C:\NinjaAutoprovAppData\data.bin")

        Dim xLicense As ServerLicense.Lic = Application("AppVarName_License")

        Dim xSyncResponse As Sync.SyncResponse = DeserializeObject(Of Sync.SyncResponse)(bData, True, xLicense.saltKey)

    End Sub


End Class
