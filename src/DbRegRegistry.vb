''' <summary>
''' The registration store: the product code is kept under HKCU Software\Galtario\ProductAndVersion.
''' </summary>
Friend NotInheritable Class DbRegRegistry
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The product's registry key name, for example "RealTimeToExcel\2.0".
    ''' </summary>
    Friend Shared Property ProductAndVersion As String

    ''' <summary>
    ''' The registered product code, or Nothing when none is registered.
    ''' </summary>
    Friend Shared ReadOnly Property ProductCode As String
        Get
            If String.IsNullOrEmpty(ProductAndVersion) Then Return Nothing
            Return CType(Registry.GetValue("HKEY_CURRENT_USER\Software\Galtario\" & ProductAndVersion, "ProductCode", Nothing), String)
        End Get
    End Property

    ''' <summary>
    ''' True only for a registered code that PCode verifies.
    ''' </summary>
    Friend Shared ReadOnly Property IsCodeOK As Boolean
        Get
            Dim code As String = ProductCode
            If String.IsNullOrEmpty(code) Then Return False
            Try
                Return New PCode(code).VerifyCode()
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property
End Class
