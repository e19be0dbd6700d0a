' Lets the user run one of several fixed evaluations against the SQLite database
' `MelderDB.sqlite`, stored beside the active drawing, and show the resulting table in a grid.
' Double-clicking a result row opens or activates the drawing named in that row and zooms to the
' row's position. `HighlightObject` relies on `GetDrawing` to decide whether the zoom may proceed.
' When paper space is active, the point is mapped through a viewport's transform before zooming.
Imports System.Data.SQLite
Imports System.IO
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.TORTERIOAcadConn

Public Class ucAuswertung
    Private Sub ucAuswertung_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Each item must derive from `cTORTERIOAuswertung`, because the query button casts the
        ' selected item to that type.
        Me.cmbQuery.Items.Add(New cAusw_DoubleAdr)
        Me.cmbQuery.Items.Add(New cAusw_AdrStruktur)
        Me.cmbQuery.Items.Add(New cAusw_DoublePos)

    End Sub
    Private Sub cmdStartQuery_Click(sender As Object, e As EventArgs) Handles cmdStartQuery.Click
        Dim acDoc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument

        ' The database is looked up in the folder of the active drawing, so each drawing folder
        ' has its own database.
        Dim DBPathName As String = Path.Combine(Path.GetDirectoryName(acDoc.Name), "MelderDB.sqlite")
        If Me.cmbQuery.SelectedItem Is Nothing Then
            MsgBox("Keine Abfrage ausgewählt.")
        ElseIf File.Exists(DBPathName) Then
            Dim DBConn As SQLiteConnection = New SQLiteConnection("Data Source=" & DBPathName & "")
            DBConn.Open()

            ' Every combo item is a cTORTERIOAuswertung, and the grid shows whatever table it
            ' returns.
            Dim res As Data.DataTable = CType(Me.cmbQuery.SelectedItem, cTORTERIOAuswertung).GetList(DBConn)
            ' `GetList` must finish before the connection is disposed; the returned `DataTable` is
            ' held in memory, so binding it to the grid still works afterwards.
            DBConn.Dispose()
            Me.dg_Erg.DataSource = res
        Else
            MsgBox("Keine Datenbank zur Zeichnung vorhanden.")

        End If
    End Sub

    Private Sub dg_Erg_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles dg_Erg.CellContentClick

    End Sub


    Private Sub dg_Erg_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles dg_Erg.CellDoubleClick
        ' Clicks on the header row give a row index of -1 and are ignored.
        If e.RowIndex < 0 Then Exit Sub
        ' Rows bound from a `DataTable` come through as `DataRowView`; any other bound item is
        ' ignored.
        Dim drv As Data.DataRowView = TryCast(Me.dg_Erg.Rows(e.RowIndex).DataBoundItem, Data.DataRowView)
        If drv Is Nothing Then Exit Sub
        HighlightObject(drv.Row)
    End Sub

    ''' <summary>
    ''' Setzt den Focus auf ein Element.
    ''' </summary>
    ''' <param name="dr">Datenzeile des Elements</param>
    Private Sub HighlightObject(ByVal dr As Data.DataRow)
        If dr Is Nothing Then Exit Sub
        Try

            Dim relPath As String = CStr(dr("DWGName"))
            ' DWGName is stored relative to the folder of the current drawing; an empty one stays
            ' empty, so GetDrawing asks about the missing drawing name.
            Dim absPath As String = If(relPath = "", "", IO.Path.Combine(IO.Path.GetDirectoryName(TORTERIOAcConn.AcadDocument_Current.Name), relPath))
            ' The zoom runs only when `GetDrawing` returns True. That can mean the target drawing
            ' is now active, or that the user chose to use the current drawing.
            If GetDrawing(absPath) Then
                '2. In Modellbereich wechseln
                Dim acDoc As Document = TORTERIOAcConn.AcadDocument_Current
                ' `MSpace`, `ActiveLayout` and `ZoomWindow` are reached through the COM document,
                ' not the managed one.
                Dim acadDoc As Autodesk.AutoCAD.Interop.AcadDocument = CType(AcadVersionSpecific.getAcadDocCOM(acDoc, True), Autodesk.AutoCAD.Interop.AcadDocument)
                acadDoc.MSpace = True

                'Den User zu den geprüften Elementen zoomen, damit er es finen Kann.
                Dim mittePunkt As Point3d = New Point3d(CDbl(dr("PosX")), CDbl(dr("posy")), 0)

                ' Convert from Paper Space to Model Space, if needed.
                Dim Faktor As Double = 1
                Dim acTrans As Transaction
                Dim matWCS2DCS As Matrix3d
                matWCS2DCS = Matrix3d.Identity

                ' The transaction only reads the layout and its viewports, so it is disposed
                ' without committing.
                acTrans = acDoc.TransactionManager.StartTransaction

                ' If we are in Paper Space.
                If acadDoc.ActiveLayout.ModelType = False Then
                    Dim acLayoutMgr As LayoutManager
                    Dim acLayout As Layout

                    ' Get the current layout.
                    acLayoutMgr = LayoutManager.Current
                    acLayout = DirectCast(acTrans.GetObject(acLayoutMgr.GetLayoutId(acLayoutMgr.CurrentLayout), OpenMode.ForRead), Layout)

                    Dim acBlkTblRec As BlockTableRecord
                    acBlkTblRec = DirectCast(acTrans.GetObject(acLayout.BlockTableRecordId, OpenMode.ForRead), BlockTableRecord)

                    ' Loop through the entities in the current layout.
                    For Each objID As ObjectId In acBlkTblRec
                        Dim ent As Entity = DirectCast(acTrans.GetObject(objID, OpenMode.ForRead), Entity)

                        If TypeOf ent Is Viewport Then
                            Dim aVp As Viewport = DirectCast(ent, Viewport)
                            Dim vc As Point3d = New Point3d(aVp.ViewCenter.X, aVp.ViewCenter.Y, 0)

                            ' The matrix is rebuilt from scratch for each viewport found, so the
                            ' last viewport visited decides the result. The factors apply right to
                            ' left: into the view plane, then the twist, then scaling about the
                            ' view center, then the shift from view center to the viewport's
                            ' paper-space center.
                            matWCS2DCS = Matrix3d.Displacement(vc - aVp.CenterPoint) * Matrix3d.Scaling(aVp.CustomScale, vc)


                            matWCS2DCS = matWCS2DCS * Matrix3d.Rotation(aVp.TwistAngle, Vector3d.ZAxis, Point3d.Origin)

                            matWCS2DCS = matWCS2DCS * Matrix3d.WorldToPlane(New Plane(aVp.ViewTarget, aVp.ViewDirection))
                            ' Leaving model space inside the viewport makes the later zoom act on
                            ' the paper-space layout, where the transformed point lives.
                            acadDoc.MSpace = False
                        End If
                    Next

                End If
                acTrans.Dispose()
                ' In model space the matrix stays the identity, so the point is used unchanged.
                Dim mittePunkt1 As Point3d = mittePunkt.TransformBy(matWCS2DCS)

                Dim llArray(2) As Double
                Dim urArray(2) As Double


                ' With `Faktor` = 1 the window is 2 units wide. For example, point (100, 50) gives
                ' corners (99, 49) and (101, 51).
                llArray(0) = mittePunkt1.X - Faktor
                llArray(1) = mittePunkt1.Y - Faktor
                urArray(0) = mittePunkt1.X + Faktor
                urArray(1) = mittePunkt1.Y + Faktor

                acadDoc.Application.ZoomWindow(llArray, urArray)

            End If
        Catch ex As Exception
            MsgBox("Unbekannter Fehler bei Zoom-To-Element" & vbCrLf & ex.Message)
        End Try
    End Sub

    Private Function GetDrawing(ByVal dwgname As String) As Boolean
        Try
            ' On any exception the error is shown and the result stays False, so the caller skips
            ' the zoom.
            GetDrawing = False

            ' Both the empty-name case and the missing-file case let the user fall back to the
            ' current drawing by answering Yes.
            If dwgname = String.Empty Then
                If MsgBox("Es ist keine Zeichnung definiert." & vbCrLf &
                          "Möchten Sie es in der aktuellen Zeichnung anzeigen?", _
                          MsgBoxStyle.YesNo, "Keine Zeichnung definiert") = MsgBoxResult.No Then
                    GetDrawing = False
                Else
                    GetDrawing = True
                End If
            ElseIf dwgname <> String.Empty AndAlso Not System.IO.File.Exists(dwgname) Then
                If MsgBox("Die Zeichnung kann nicht gefunden werden." & vbCrLf &
                          "Möchten Sie es in der aktuellen Zeichnung anzeigen?" & vbCrLf & vbCrLf & dwgname, _
                          MsgBoxStyle.YesNo, "Zeichnung nicht gefunden") = MsgBoxResult.No Then
                    GetDrawing = False
                Else
                    GetDrawing = True
                End If
            ElseIf dwgname <> String.Empty AndAlso IO.File.Exists(dwgname) AndAlso dwgname.ToLower <> Application.DocumentManager.MdiActiveDocument.Name.ToLower Then
                'Prüfen, ob die Zeichnung schon geöffnet wurde
                Dim dc As DocumentCollection = TORTERIOAcConn.AcadDocCOLL
                Dim myDWGDoc As Document

                myDWGDoc = AcadVersionSpecific.openAcadDocument(dc, dwgname, False)

                'Dokument nach vorne holen
                Application.DocumentManager.MdiActiveDocument = myDWGDoc

                GetDrawing = True

            ElseIf Application.DocumentManager.MdiActiveDocument.Name.ToLower = dwgname.ToLower Then
                GetDrawing = True
                Exit Function
            End If


        Catch ex As Exception
            MsgBox("Fehler beim Öffnen der Zeichnung" & vbCrLf & ex.Message)
        End Try
    End Function
End Class
