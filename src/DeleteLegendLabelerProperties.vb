Option Compare Text
Option Explicit On

Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Geodatabase


''' <summary>
''' Gives ArcMap a command that hands the layer chosen in the table of contents to
''' FENDEVEXLegendSymbolLabeler.RemoveLegendSymbolLabelProperties, but only after the user confirms
''' a Yes/No prompt. When the assembly is registered or unregistered for COM, the shared functions
''' add or remove the class's CLSID key in the ArcMap commands category. OnCreate stores the
''' application hook, and OnClick later reads the document from it, so OnCreate must run before any
''' click. Every exception raised during a click is shown in the FENDEVEXExceptionHandler dialog and
''' does not propagate.
''' </summary>
<ComClass(DeleteLegendLabelerProperties.ClassId, DeleteLegendLabelerProperties.InterfaceId, DeleteLegendLabelerProperties.EventsId)> _
<ProgId("DrasaRa.DeleteLegendLabelerProperties")> _
Public NotInheritable Class DeleteLegendLabelerProperties
    Inherits BaseCommand

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' COM registration runs this. The category entry must be written here so that ArcMap finds the
    ''' command in its commands category.
    ''' </summary>
    <ComRegisterFunction()> _
    <ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

        'Add any COM registration code after the ArcGISCategoryRegistration() call

    End Sub

    <ComUnregisterFunction()> _
    <ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call

    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    ''' <summary>
    ''' Required method for ArcGIS Component Category registration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces are escapes, so the key ends with the GUID inside a single pair of
        ' braces. Because a Guid formats in lowercase, this class gives
        ' HKEY_CLASSES_ROOT\CLSID\{dd938d39-0fbc-43e0-a5d6-6afbb259156b}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region
#End Region

    Private m_application As IApplication
    ''' <summary>
    ''' These GUIDs fix the COM identity named in the ComClass attribute. If they change, ArcMap
    ''' sees the registered command as a different class.
    ''' </summary>
    Public Const ClassId As String = "DD938D39-0FBC-43E0-A5D6-6AFBB259156B"
    Public Const InterfaceId As String = "83E408FE-E6C9-471B-8CBF-5F45670E0DEF"
    Public Const EventsId As String = "9CA5D355-B80B-4A05-BF16-92007FFEDC44"


    Public Sub New()
        MyBase.New()
        m_category = "SelriNex Tools"
        m_caption = "Delete Legend Symbol Labeler Properties..."
        m_message = "Deletes legend symbol labels properties from selected."
        m_toolTip = "Delete Legend Symbol Labeler Properties"
        m_name = "SelriNex_LegendLabeler"

        ' Bitmap(Type, String) looks up the name as an embedded resource next to this type. If it
        ' fails, the error is only traced and the command has no image.
        Try
            Dim bitmapResourceName As String = "LegendLabelerDelete.bmp"
            m_bitmap = New Bitmap(Me.GetType(), bitmapResourceName)
        Catch e As System.Exception
            Trace.WriteLine(e.Message, "Invalid Bitmap")
        End Try
    End Sub


    Public Overrides Sub OnCreate(ByVal hook As Object)

        ' If the hook is Nothing, m_application stays unset. OnClick then fails inside its Try
        ' block and reports through the error dialog.
        If Not hook Is Nothing Then
            m_application = hook
            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then

                m_enabled = True

            Else

                m_enabled = False

            End If

        End If


    End Sub
    ''' <summary>
    ''' Returns True whatever value OnCreate put in m_enabled.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get

            Return True

        End Get
    End Property

    Public Overrides Sub OnClick()

        Try
            Dim pActiveView As IActiveView

            Dim pMxDoc As IMxDocument
            Dim pContentsView As IContentsView
            Dim pGeoFeatureLayer As IGeoFeatureLayer
            Dim strLabel As String
            Dim nResult As Object
            Dim pLegendLabeler As FENDEVEXLegendSymbolLabeler

            pMxDoc = m_application.Document()
            pActiveView = pMxDoc.ActiveView()
            pContentsView = pMxDoc.CurrentContentsView

            ' Only a geo feature layer passes this test. Any other selection in the table of
            ' contents, or no selection at all, gets the warning and ends the click.
            If TypeOf pContentsView.SelectedItem Is IGeoFeatureLayer = False Then
                MsgBox("You must first select a Feature Layer in ArcMap table of contents before using this tool.", MsgBoxStyle.Exclamation, "Select Feature Layer")
                Exit Sub
            Else
                pGeoFeatureLayer = pContentsView.SelectedItem()
                pLegendLabeler = New FENDEVEXLegendSymbolLabeler
                strLabel = ""
                strLabel = strLabel & "Remove Legend Symbol Labeler properties from selected layer?"

                ' MsgBox returns a MsgBoxResult, which is held here in an Object. Only No stops
                ' before the removal.
                nResult = MsgBox(strLabel, MsgBoxStyle.YesNo, "Remove Legend Label Properties?")

                If nResult = MsgBoxResult.No Then
                    Exit Sub
                End If

                pLegendLabeler.RemoveLegendSymbolLabelProperties(pGeoFeatureLayer)

            End If

        Catch ex As Exception

            ' Errors from the document, the contents view or the removal all end here as an
            ' OK-only dialog, and the sub returns without rethrowing.
            FENDEVEXExceptionHandler.HandledExceptionManager.ShowDialog("An error has occured while attempting delete savedLegend Symbol Labeler properties." & vbCrLf, "", "", ex, MessageBoxButtons.OK, MessageBoxIcon.Exclamation, FENDEVEXExceptionHandler.HandledExceptionManager.UserErrorDefaultButton.Default)
            Return
        End Try

    End Sub

    ''' <summary>
    ''' The getter has no Return, so it yields the Boolean default of False and the command never
    ''' shows as checked.
    ''' </summary>
    Public Overrides ReadOnly Property Checked() As Boolean
        Get

        End Get
    End Property

End Class
