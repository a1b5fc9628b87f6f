' Stand-in for mRibbon.RibbonButton, a ribbon-style button library that no registry here serves:
' a Windows Forms Button showing its Image above its Text.
Namespace Global.mRibbon

    Public Class RibbonButton
        Inherits Button

        Public Sub New()
            TextImageRelation = TextImageRelation.ImageAboveText
        End Sub

        ''' <summary>A flat button has no border until pressed.</summary>
        Public Property IsFlat As Boolean
            Get
                Return FlatStyle = FlatStyle.Flat
            End Get
            Set(ByVal value As Boolean)
                FlatStyle = If(value, FlatStyle.Flat, FlatStyle.Standard)
                FlatAppearance.BorderSize = If(value, 0, 1)
            End Set
        End Property

        Public Property IsPressed As Boolean
    End Class

End Namespace
