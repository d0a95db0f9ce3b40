Namespace My.Resources

    ''' <summary>
    ''' The status icons, embedded in the assembly as PNG files (Resources\*.png).
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module Resources

        Private Function Obraz(ByVal pNazwa As String) As Bitmap
            Return New Bitmap(GetType(Resources).Assembly.GetManifestResourceStream(pNazwa & ".png"))
        End Function

        Friend ReadOnly Property STOPY_16x16 As Bitmap
            Get
                Return Obraz("STOPY_16x16")
            End Get
        End Property

        Friend ReadOnly Property Uwaga_16x16 As Bitmap
            Get
                Return Obraz("Uwaga_16x16")
            End Get
        End Property

        Friend ReadOnly Property Uwaga_16x16_czerwone As Bitmap
            Get
                Return Obraz("Uwaga_16x16_czerwone")
            End Get
        End Property

    End Module

End Namespace
