' Stand-in for Autodesk.AutoCAD.Internal: flushing pending graphics of the active document.

Namespace Autodesk.AutoCAD.Internal

    Public NotInheritable Class Utils

        Private Sub New()
        End Sub

        ''' <summary>Flushes the active document's pending graphics (counted on the document).</summary>
        Public Shared Sub FlushGraphics()
            Dim doc = Global.Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
            If doc IsNot Nothing Then doc.FlushGraphicsCount += 1
        End Sub
    End Class

End Namespace
