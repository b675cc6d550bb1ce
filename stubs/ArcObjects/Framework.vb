' Stand-in for ESRI.ArcGIS.Framework, part of the ArcObjects stand-in for the ArcMap host
' (README: stubs): the application with its document.
Imports ESRI.ArcGIS.ArcMapUI

Namespace ESRI.ArcGIS.Framework
    Public Interface IDocument
    End Interface

    Public Interface IApplication
        ReadOnly Property Document As IDocument
        ReadOnly Property hWnd As Integer
        Sub SaveDocument(Optional ByVal saveAsPath As String = "")
    End Interface

    Public Class Application
        Implements IApplication
        Private ReadOnly mDoc As MxDocument
        Private mPath As String = ""
        Public Sub New(ByVal doc As MxDocument)
            mDoc = doc
        End Sub
        Public ReadOnly Property Document As IDocument Implements IApplication.Document
            Get
                Return mDoc
            End Get
        End Property
        Public ReadOnly Property hWnd As Integer Implements IApplication.hWnd
            Get
                Return 0
            End Get
        End Property
        ''' <summary>Saves the document to its path, or to saveAsPath, which becomes its path.</summary>
        Public Sub SaveDocument(Optional ByVal saveAsPath As String = "") Implements IApplication.SaveDocument
            If saveAsPath <> "" Then mPath = saveAsPath
            If mPath = "" Then Throw New InvalidOperationException("The document has no path yet.")
            mDoc.Save(mPath)
        End Sub
    End Class
End Namespace
