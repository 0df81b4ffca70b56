''' <summary>
''' Declares a single parameterless Refresh method that implementing types must provide.
''' </summary>
Friend Interface IRefreshable
    Sub Refresh()
End Interface
