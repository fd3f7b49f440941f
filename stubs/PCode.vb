' Stand-in for the maker's product code verification, which is not part of this project. It reads
' the product number from a code and refuses every code: VerifyCode is always False, so RenlaLix
' runs unregistered. Compiled into RenlaLix.

''' <summary>
''' A product code, "product-serial", for example "146-...".
''' </summary>
Friend Class PCode
    Private ReadOnly Code As String

    Friend Sub New(ByVal code As String)
        Me.Code = code
    End Sub

    ''' <summary>
    ''' The product number before the first "-". Throws for a code that has none.
    ''' </summary>
    Friend ReadOnly Property Product As Integer
        Get
            Return Integer.Parse(Code.Split("-"c)(0), Globalization.CultureInfo.InvariantCulture)
        End Get
    End Property

    ''' <summary>
    ''' No code is verified here.
    ''' </summary>
    Friend Function VerifyCode() As Boolean
        Return False
    End Function
End Class
