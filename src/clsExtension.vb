' Registers a COM class in ArcMap's extension category so ArcMap loads it. Startup keeps the host
' application and its document and passes the document to SetUpDocumentEvent; Shutdown releases
' those references. The two document handlers exit below the Pro tier; otherwise they find the
' feature-layer context menu and add the LegendLabeler command to it. Option Compare Text makes
' string comparisons in this file case-insensitive.
Option Compare Text
#Region "Imports"
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
#End Region


<ComClass("4B065167-CEEA-41E0-B161-4DF638A36483", "7176072A-152B-4439-BE04-195D224DDE8B", "E3EDA6E3-85CC-498A-B52C-8E894C479441")> _
<ProgId("DrasaRa.Extension")> _
Partial Public Class clsExtension
    Implements ESRI.ArcGIS.esriSystem.IExtension

#Region "Register/Unregister Function"
    ' Only these two routines need to be modified

    <ComRegisterFunctionAttribute()> _
    <ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Runs when the assembly is registered for COM and adds the class to the MxExtension
        ' category, which is how ArcMap discovers it.
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunctionAttribute()> _
    <ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Runs at COM unregistration and removes the category entry added at registration.
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Doubled braces are literal braces, so a GUID 4B065167-... becomes
        ' HKEY_CLASSES_ROOT\CLSID\{4B065167-...}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' Register this object to be a MxExtension
        ESRI.ArcGIS.ADF.CATIDs.MxExtension.Register(regKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' Unregister the MxExtension Category
        ESRI.ArcGIS.ADF.CATIDs.MxExtension.Unregister(regKey)
    End Sub

#End Region

    Public Sub New()
        ' Do Nothing
    End Sub

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.esriSystem.IExtension.Name
        Get
            ' Name under which ArcMap identifies this extension.
            Return "DrasaRa"
        End Get
    End Property

    Public Sub Shutdown() Implements ESRI.ArcGIS.esriSystem.IExtension.Shutdown
        ' Drops the references stored in Startup so the extension holds no application or document
        ' after ArcMap shuts it down.
        m_docEvents = Nothing
        m_application = Nothing
        m_MXDoc = Nothing
    End Sub

    Public Sub Startup(ByRef initializationData As Object) Implements ESRI.ArcGIS.esriSystem.IExtension.Startup
        Try
            ' An object that is not an IApplication throws InvalidCastException here, which the
            ' Catch below reports.
            m_application = CType(initializationData, IApplication)

            ' With no application there is no document, so nothing is stored or hooked.
            If (m_application Is Nothing) Then Exit Sub
            m_MXDoc = m_application.Document

            SetUpDocumentEvent(m_application.Document)

        Catch ex As Exception
            ' Startup errors are shown to the user instead of being passed back to ArcMap.
            MsgBox(ex.ToString)
        End Try

    End Sub

    'Adds a LegendLabeler Extension entry to the FeatureLayerContextMenu
    Private Sub OnNewDocument()
        ' Relies on the enum order: Viewer, Basic and Advanced are all below Pro, so only Pro
        ' continues.
        If LicenseLevel(False) < FENDEVEXLicense.FENDEVEXPro Then Exit Sub
        Dim pApplication As IApplication
        Dim pMxDoc As IMxDocument
        ' Gets the running application through the AppRef singleton rather than the stored
        ' m_application.
        Dim appRefType As Type = Type.GetTypeFromProgID("esriFramework.AppRef")
        Dim appRefObject As Object = Activator.CreateInstance(appRefType)
        pApplication = CType(appRefObject, IApplication)
        pMxDoc = pApplication.Document
        Dim thisUID As IUID = New UID
        thisUID.Value = "esriArcMapUI.FeatureLayerContextMenu"
        Dim pFeatLayerContextMenu As ICommandBar = _
          pApplication.Document.CommandBars.Find(thisUID, False, False)

        ' Find returns Nothing when the menu is absent, and in that case nothing is added.
        If Not pFeatLayerContextMenu Is Nothing Then
            Dim command As ICommandItem
            ' Type.Missing leaves the position unspecified, so Add places the command where it
            ' chooses by default.
            Dim pos As Object = Type.Missing
            thisUID = New UID
            thisUID.Value = "DrasaRa.LegendLabeler"
            pFeatLayerContextMenu.Add(thisUID, pos)
        End If
        thisUID = Nothing
    End Sub

    'Adds a LegendLabeler Extension entry to the FeatureLayerContextMenu
    Private Sub OnOpenDocument()
        ' Same steps as OnNewDocument, so a change to one handler should be made to the other too.
        If LicenseLevel(False) < FENDEVEXLicense.FENDEVEXPro Then Exit Sub
        Dim pApplication As IApplication
        Dim pMxDoc As IMxDocument
        Dim appRefType As Type = Type.GetTypeFromProgID("esriFramework.AppRef")
        Dim appRefObject As Object = Activator.CreateInstance(appRefType)
        pApplication = CType(appRefObject, IApplication)
        pMxDoc = pApplication.Document
        Dim thisUID As IUID = New UID
        thisUID.Value = "esriArcMapUI.FeatureLayerContextMenu"
        Dim pFeatLayerContextMenu As ICommandBar = _
          pApplication.Document.CommandBars.Find(thisUID, False, False)

        If Not pFeatLayerContextMenu Is Nothing Then
            Dim command As ICommandItem
            Dim pos As Object = Type.Missing
            thisUID = New UID
            thisUID.Value = "DrasaRa.LegendLabeler"
            pFeatLayerContextMenu.Add(thisUID, pos)
        End If
        thisUID = Nothing
    End Sub

End Class
