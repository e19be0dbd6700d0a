Imports System.IO
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Opens copies of the sample drawing in the stand-in host and runs the add-in's commands with
''' typed answers, the way the host example does.
''' </summary>
Friend Module TestDrawing

    Friend ReadOnly Property BinFolder As String
        Get
            Return Path.GetDirectoryName(GetType(TestDrawing).Assembly.Location)
        End Get
    End Property

    ''' <summary>Copies the sample drawings into a new folder and opens the named one as the active document.</summary>
    Friend Function OpenSample(Optional name As String = "plan.dwg") As Document
        Dim folder As String = Path.Combine(Path.GetTempPath(), "eldefen-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(folder)
        For Each f In Directory.GetFiles(Path.Combine(BinFolder, "sample"))
            File.Copy(f, Path.Combine(folder, Path.GetFileName(f)))
        Next
        Return Application.DocumentManager.Open(Path.Combine(folder, name))
    End Function

    ''' <summary>Runs the action with the given prompt answers and returns what was written to the command line.</summary>
    Friend Function Run(answers As String, action As Action) As String
        Dim output As New StringWriter
        Editor.Input = New StringReader(answers)
        Editor.Output = output
        Try
            action()
        Finally
            Editor.Input = New StringReader("")
            Editor.Output = TextWriter.Null
        End Try
        Return output.ToString
    End Function

    ''' <summary>The model-space entities of the active drawing on the given layer.</summary>
    Friend Function OnLayer(doc As Document, layer As String) As List(Of Entity)
        Dim result As New List(Of Entity)
        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
            Dim bt As BlockTable = tr.GetObject(doc.Database.BlockTableId, OpenMode.ForRead)
            Dim ms As BlockTableRecord = tr.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForRead)
            For Each id As ObjectId In ms
                Dim ent As Entity = tr.GetObject(id, OpenMode.ForRead)
                If String.Equals(ent.Layer, layer, StringComparison.OrdinalIgnoreCase) Then result.Add(ent)
            Next
        End Using
        Return result
    End Function

    Friend Function Handle(doc As Document, hex As String) As ObjectId
        Return doc.Database.GetObjectIdFromHandle(hex)
    End Function

End Module
