' Stand-in for Autodesk.AutoCAD.GraphicsInterface: the drawing context a jig's WorldDraw receives; it records what was drawn.

Namespace Autodesk.AutoCAD.GraphicsInterface

    ''' <summary>Base of everything that can be drawn (DBObject derives from it).</summary>
    Public MustInherit Class Drawable
    End Class

    Public Class WorldDraw
        Private ReadOnly pGeometry As WorldGeometry
        Private ReadOnly pDrawn As New List(Of Drawable)

        Friend Sub New()
            pGeometry = New WorldGeometry(Me)
        End Sub

        Public ReadOnly Property Geometry As WorldGeometry
            Get
                Return pGeometry
            End Get
        End Property

        ''' <summary>Everything drawn through Geometry.Draw, in drawing order.</summary>
        Friend ReadOnly Property Drawn As List(Of Drawable)
            Get
                Return pDrawn
            End Get
        End Property
    End Class

    Public Class WorldGeometry
        Private ReadOnly pOwner As WorldDraw

        Friend Sub New(owner As WorldDraw)
            pOwner = owner
        End Sub

        ''' <summary>Draws (records) the drawable; returns True only when drawing was aborted, which never happens here.</summary>
        Public Function Draw(value As Drawable) As Boolean
            If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))
            pOwner.Drawn.Add(value)
            Return False
        End Function
    End Class

End Namespace
