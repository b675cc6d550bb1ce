Imports ESRI.ArcGIS.ArcMapUI

Partial Public Class frmHEPList
    ''' <summary>
    ''' Written from its caller (init; it was in no file): hooks the document's events once through
    ''' the two handler fields, so the list of HEP types is read again when a document is opened.
    ''' A document that raises no events is left alone.
    ''' </summary>
    Private Sub RerouteEvents()
        If mxDoc_OpenDocumentEvt IsNot Nothing OrElse Not TypeOf m_doc Is IDocumentEvents_Event Then Exit Sub
        mxDoc_OpenDocumentEvt = Sub() init(m_ApConfigLANVANEX)
        mxDoc_ActiveViewChanged = Sub() m_doc = progMgr.pMxDoc
        AddHandler CType(m_doc, IDocumentEvents_Event).OpenDocument, mxDoc_OpenDocumentEvt
        AddHandler CType(m_doc, IDocumentEvents_Event).ActiveViewChanged, mxDoc_ActiveViewChanged
    End Sub
End Class
