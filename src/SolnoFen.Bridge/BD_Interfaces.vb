''' <summary>
''' Declares a license probe contract and a contract for refreshable objects.
''' </summary>
Friend Interface ILicenseProbe
    Function IsEnabled() As Boolean
    Function GetState() As Object
    Sub Reset()
End Interface

Friend Interface IRefreshable
    Sub Refresh()
End Interface
