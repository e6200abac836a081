''' <summary>
''' Holds the program's one script compiler. Application creates it at start; the editors,
''' adapters and script window use it from here.
''' </summary>
Public Module modDebug

    Public m_Compiler As Compiler

End Module
