' Stand-in for Autodesk.AutoCAD.Colors: ACI colours (with ByLayer/ByBlock) and transparency.

Namespace Autodesk.AutoCAD.Colors

    Public Enum ColorMethod
        ByBlock = 193
        ByAci = 195
    End Enum

    ''' <summary>An AutoCAD Color Index colour: 256 = ByLayer, 0 = ByBlock, 1-255 = the index.</summary>
    Public NotInheritable Class Color
        Private ReadOnly pIndex As Short

        Private Sub New(index As Short)
            pIndex = index
        End Sub

        Public Shared Function FromColorIndex(colorMethod As ColorMethod, colorIndex As Short) As Color
            Select Case colorMethod
                Case ColorMethod.ByBlock
                    Return New Color(0)
                Case ColorMethod.ByAci
                    If colorIndex < 0 OrElse colorIndex > 256 Then Throw New ArgumentOutOfRangeException(NameOf(colorIndex), "Colour index must be 0-256.")
                    Return New Color(colorIndex)
                ' ByLayer and every colour method other than the two above throw here. AutoCAD's
                ' FromColorIndex also accepts ByLayer.
                Case Else
                    Throw New ArgumentException("Unsupported colour method.", NameOf(colorMethod))
            End Select
        End Function

        Public ReadOnly Property ColorIndex As Short
            Get
                Return pIndex
            End Get
        End Property

        Public Overrides Function ToString() As String
            If pIndex = 256 Then Return "BYLAYER"
            If pIndex = 0 Then Return "BYBLOCK"
            Return pIndex.ToString(Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class

    Public Enum TransparencyMethod
        ByLayer = 0
    End Enum

    ''' <summary>Transparency by layer, by block or by alpha (255 = opaque); a default instance is invalid.</summary>
    Public Structure Transparency
        Private Const KindInvalid As Byte = 0
        Private Const KindByLayer As Byte = 1
        Private Const KindByBlock As Byte = 2
        Private Const KindByAlpha As Byte = 3

        Private ReadOnly pKind As Byte
        Private ReadOnly pAlpha As Byte

        Public Sub New(transparencyMethod As TransparencyMethod)
            ' Only ByLayer is accepted here. AutoCAD's TransparencyMethod also has ByBlock and
            ' ByAlpha.
            If transparencyMethod <> TransparencyMethod.ByLayer Then Throw New ArgumentException("Unsupported transparency method.", NameOf(transparencyMethod))
            pKind = KindByLayer
            pAlpha = 255
        End Sub

        ''' <summary>
        ''' This constructor is Friend here, while AutoCAD's Transparency has a public constructor
        ''' that takes the alpha byte.
        ''' </summary>
        Friend Sub New(alpha As Byte)
            pKind = KindByAlpha
            pAlpha = alpha
        End Sub

        Private Sub New(kind As Byte, alpha As Byte)
            pKind = kind
            pAlpha = alpha
        End Sub

        Friend Shared ReadOnly Property ByBlockValue As Transparency
            Get
                Return New Transparency(KindByBlock, 255)
            End Get
        End Property

        ''' <summary>Layer transparency in percent (0 = opaque, 90 = most transparent allowed) as alpha.</summary>
        Friend Shared Function FromPercent(percent As Integer) As Transparency
            If percent < 0 OrElse percent > 90 Then Throw New ArgumentOutOfRangeException(NameOf(percent), "Transparency must be 0-90 percent.")
            Return New Transparency(CByte(Math.Round((100 - percent) * 255.0 / 100.0)))
        End Function

        Friend ReadOnly Property Percent As Integer
            Get
                If pKind <> KindByAlpha Then Return 0
                Return CInt(Math.Round(100.0 - pAlpha * 100.0 / 255.0))
            End Get
        End Property

        Public ReadOnly Property IsByLayer As Boolean
            Get
                Return pKind = KindByLayer
            End Get
        End Property

        Public ReadOnly Property IsByBlock As Boolean
            Get
                Return pKind = KindByBlock
            End Get
        End Property

        Public ReadOnly Property IsByAlpha As Boolean
            Get
                Return pKind = KindByAlpha
            End Get
        End Property

        Public ReadOnly Property IsInvalid As Boolean
            Get
                Return pKind = KindInvalid
            End Get
        End Property

        Public ReadOnly Property Alpha As Byte
            Get
                Return pAlpha
            End Get
        End Property
    End Structure

End Namespace
