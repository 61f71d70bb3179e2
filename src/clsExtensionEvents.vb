Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework

Partial Public Class clsExtension
    Private m_application As IApplication
    Private m_MXDoc As IMxDocument
    ' Shutdown sets this to Nothing, which also detaches the two handlers below.
    Private WithEvents m_docEvents As IDocumentEvents_Event

    ''' <summary>
    ''' Hooks the document's NewDocument and OpenDocument events.
    ''' </summary>
    Private Sub SetUpDocumentEvent(ByVal myDocument As IDocument)
        m_docEvents = CType(myDocument, IDocumentEvents_Event)
    End Sub

    Private Sub m_docEvents_NewDocument() Handles m_docEvents.NewDocument
        OnNewDocument()
    End Sub

    Private Sub m_docEvents_OpenDocument() Handles m_docEvents.OpenDocument
        OnOpenDocument()
    End Sub
End Class
