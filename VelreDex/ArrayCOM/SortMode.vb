Namespace ArrayCOM

    ''' <summary>
    ''' Not COM-visible, so Sort receives its mode as a string such as "ta".
    ''' </summary>
    Friend Enum SortMode
        TextAscending = 0        'ta
        TextDescending = 1       'td
        NumericAscending = 2     'na
        NumericDescending = 3    'nd
    End Enum

End Namespace
