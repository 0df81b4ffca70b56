''' <summary>
''' Declares a config source that tries loading, returns one untyped value, and unloads.
''' </summary>
Friend Interface IConfigSource
    Function TryLoad() As Boolean
    Function GetValue() As Object
    Sub Unload()
End Interface
