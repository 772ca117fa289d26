''' <summary>
''' Holds one shared string that any code in this assembly can read or set.
''' </summary>
Module Helpers
    ''' <summary>
    ''' Stays Nothing until some code assigns it.
    ''' </summary>
    Friend certificatePassword As String
End Module
