''' <summary>
''' A single call that loads data and sets cache properties.
''' </summary>
Public Interface IXnSystemLoadingService

    Sub LoadDataAndSetCacheProperties()
    
End Interface
