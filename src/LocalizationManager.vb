''' <summary>
''' Selects the culture of the product's resources.
''' </summary>
Friend NotInheritable Class LocalizationManager
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Loads the resources of the product name for culture, and makes later resource lookups use
    ''' that culture. This assembly holds the resources of its one product.
    ''' </summary>
    Friend Shared Sub Load(ByVal name As String, ByVal culture As CultureInfo)
        My.Resources.Culture = culture
        My.Resources.ResourceManager.GetResourceSet(culture, True, True)
    End Sub
End Class
