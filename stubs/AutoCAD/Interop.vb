' Stand-in for Autodesk.AutoCAD.Interop: a document's COM-style object (space switch, active layout, zoom).

Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.Interop

    ''' <summary>The COM-style object of one document (AcadVersionSpecific.getAcadDocCOM returns it).</summary>
    Public NotInheritable Class AcadDocument
        Private ReadOnly pActiveLayout As Common.AcadLayout
        Private ReadOnly pApplication As AcadApplication
        Private pMSpace As Boolean = True

        Friend Sub New()
            pActiveLayout = New Common.AcadLayout()
            pApplication = New AcadApplication()
        End Sub

        ''' <summary>True while model space is active in a paper-space viewport; kept as set.</summary>
        Public Property MSpace As Boolean
            Get
                Return pMSpace
            End Get
            Set(value As Boolean)
                pMSpace = value
            End Set
        End Property

        Public ReadOnly Property ActiveLayout As Common.AcadLayout
            Get
                Return pActiveLayout
            End Get
        End Property

        Public ReadOnly Property Application As AcadApplication
            Get
                Return pApplication
            End Get
        End Property
    End Class

    ''' <summary>The application's COM-style object; zooms act on the active document, as in the host.</summary>
    Public NotInheritable Class AcadApplication

        Friend Sub New()
        End Sub

        ''' <summary>Makes the window from lowerLeft to upperRight (x, y[, z] arrays) the active document's current view.</summary>
        Public Sub ZoomWindow(lowerLeft As Double(), upperRight As Double())
            Dim doc As Document = Core.Application.DocumentManager.MdiActiveDocument
            If doc Is Nothing Then Throw New InvalidOperationException("No active document.")
            Dim width As Double = Math.Abs(upperRight(0) - lowerLeft(0))
            Dim height As Double = Math.Abs(upperRight(1) - lowerLeft(1))
            If width = 0 OrElse height = 0 Then Throw New ArgumentException("The zoom window has no area.")
            doc.ViewCenter = New Point2d((lowerLeft(0) + upperRight(0)) / 2, (lowerLeft(1) + upperRight(1)) / 2)
            doc.ViewWidth = width
            doc.ViewHeight = height
        End Sub
    End Class

End Namespace

Namespace Autodesk.AutoCAD.Interop.Common

    ''' <summary>The active layout; the stand-in's drawings have model space only.</summary>
    Public NotInheritable Class AcadLayout

        Friend Sub New()
        End Sub

        Public ReadOnly Property ModelType As Boolean
            Get
                Return True
            End Get
        End Property
    End Class

End Namespace
