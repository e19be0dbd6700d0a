' Stand-in for Autodesk.AutoCAD.Runtime: the add-in's entry interface and the command attribute the host reads.

Namespace Autodesk.AutoCAD.Runtime

    ''' <summary>The host creates each class implementing this, calls Initialize after loading and Terminate on quit.</summary>
    Public Interface IExtensionApplication
        Sub Initialize()
        Sub Terminate()
    End Interface

    ''' <summary>Marks a Public Shared method as a command; the host registers it under GlobalName (case-insensitive).</summary>
    <AttributeUsage(AttributeTargets.Method, AllowMultiple:=False)>
    Public NotInheritable Class CommandMethodAttribute
        Inherits Attribute

        Private ReadOnly pGlobalName As String

        Public Sub New(globalName As String)
            pGlobalName = globalName
        End Sub

        Friend ReadOnly Property GlobalName As String
            Get
                Return pGlobalName
            End Get
        End Property
    End Class

End Namespace
