''' <summary>
''' Declares module-wide public constants and an error record structure, with no methods or state
''' changes.
''' </summary>
Module modPublic

    ''' <summary>
    ''' -32767 is one above the smallest Short value, -32768.
    ''' </summary>
    Public Const HEMPTY As Short = -32767

    ''' <summary>
    ''' The three FT constants take consecutive values 0, 1 and 2.
    ''' </summary>
    Public Const FTMOLE As Short = 0
    Public Const FTMASS As Short = 1
    Public Const FTIDV As Short = 2

    Public Structure ErrorType
        Dim Level As Short
        Dim ID As Short
        Dim Description As String
        Dim Current As Boolean
    End Structure


End Module
