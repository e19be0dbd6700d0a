' Finds detectors that lie closer than minDist to another detector by comparing the PosX/PosY of
' every pair of rows, and returns those rows with a comment in a clone of the query result. A
' failed query or a non-numeric position returns Nothing.
Imports System.Data.SQLite

Public Class cAusw_DoublePos
    Inherits cTORTERIOAuswertung
    Public Overrides ReadOnly Property Bezeichnung As String
        Get
            Return "Doppelte Melder(Positionen)"
        End Get
    End Property
    Public Overrides Function GetList(db As SQLite.SQLiteConnection) As DataTable
        Dim myTable As DataTable = Nothing
        Try
            Dim Cmd As SQLiteCommand
            Cmd = New SQLiteCommand(db)
            Dim SqlStr As String = "select *,'' as Kommentar  " & vbCr & _
                "from T_Melder " & vbCr & _
                "Order by Meldernummer ASC"

            Cmd.CommandText = SqlStr
            Dim da As New SQLiteDataAdapter(Cmd)

            Dim ds As New DataSet
            da.Fill(ds)
            ' The threshold is in the same units as PosX and PosY.
            Dim minDist As Double = 0.1

            If ds.Tables.Count > 0 Then
                Dim tmpTable As DataTable
                tmpTable = ds.Tables(0)
                Dim returnTable As DataTable
                returnTable = tmpTable.Clone
                ' Every row is compared with every other row, so the work grows with the square of
                ' the row count.
                For i = 0 To tmpTable.Rows.Count - 1
                    Dim pX As Double = tmpTable.Rows(i)("PosX")
                    Dim pY As Double = tmpTable.Rows(i)("PosY")
                    For ii = 0 To tmpTable.Rows.Count - 1
                        If i <> ii Then
                            Dim dist As Double = Dist2D(pX, pY, tmpTable.Rows(ii)("PosX"), tmpTable.Rows(ii)("Posy"))
                            If dist < minDist Then
                                tmpTable.Rows(i)("Kommentar") = "Mehrere Melder mit geringem Abstand"
                                tmpTable.Rows(ii)("Kommentar") = "Mehrere Melder mit geringem Abstand"
                                returnTable.ImportRow(tmpTable.Rows(i))
                                returnTable.ImportRow(tmpTable.Rows(ii))
                                ' Only the first close neighbour of each row is recorded, and each
                                ' close pair is found from both sides: if A and B are close, the
                                ' result holds A, B, B, A.
                                Exit For
                            End If
                        End If

                    Next
                Next
                myTable = returnTable
            End If

        Catch ex As Exception

        End Try
        Return myTable
    End Function
    Private Function Dist2D(ByVal X1 As Double, ByVal Y1 As Double, ByVal X2 As Double, ByVal Y2 As Double) As Double
        ' Plain Euclidean distance, for example (0,0) to (0.06,0.08) is 0.1, which is not below
        ' minDist and so is not flagged.
        Return Math.Sqrt(((X2 - X1) * (X2 - X1)) + ((Y2 - Y1) * (Y2 - Y1)))
    End Function

End Class
