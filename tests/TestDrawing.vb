Imports System.IO
Imports System.Windows.Forms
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
        Return Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.Open(Path.Combine(folder, name))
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

    ''' <summary>
    ''' Answers the next modal window (a message box or a dialog) from a timer: the answer gets the
    ''' window once it shows; the function returned gives the texts the window showed.
    ''' </summary>
    Friend Function AnswerNextDialog(answer As Action(Of Form)) As Func(Of String)
        Dim before As New List(Of Form)(System.Windows.Forms.Application.OpenForms.Cast(Of Form))
        Dim seen As String = Nothing
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   For Each f As Form In System.Windows.Forms.Application.OpenForms.Cast(Of Form).ToList
                                       If Not before.Contains(f) AndAlso f.Visible AndAlso f.Modal Then
                                           timer.Stop()
                                           seen = String.Join(vbLf, AllTexts(f))
                                           answer(f)
                                           Return
                                       End If
                                   Next
                               End Sub
        timer.Start()
        Return Function() seen
    End Function

    Friend Function AllTexts(c As Control) As List(Of String)
        Dim result As New List(Of String) From {c.Text}
        ' Mono's message box draws its text; it keeps it in a private field.
        Dim boxText = c.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        If boxText IsNot Nothing Then result.Add(CStr(boxText.GetValue(c)))
        For Each child As Control In c.Controls
            result.AddRange(AllTexts(child))
        Next
        Return result
    End Function

    ''' <summary>Answers a message box with its first button.</summary>
    Friend Sub PressFirstButton(f As Form)
        Dim b = AllControls(Of Button)(f).FirstOrDefault()
        If b IsNot Nothing Then b.PerformClick() Else f.Close()
    End Sub

    Friend Function AllControls(Of T As Control)(c As Control) As List(Of T)
        Dim result As New List(Of T)
        For Each child As Control In c.Controls
            If TypeOf child Is T Then result.Add(child)
            result.AddRange(AllControls(Of T)(child))
        Next
        Return result
    End Function

    Friend Function Handle(doc As Document, hex As String) As ObjectId
        Return doc.Database.GetObjectIdFromHandle(hex)
    End Function

End Module
