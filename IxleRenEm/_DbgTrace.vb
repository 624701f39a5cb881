''' <summary>
''' Registry settings and debug trace shared across the program for logging.
''' </summary>
Module _DbgTrace
    Public RegSettings As IxleRen.RegistrySettings
    Public DbgTrace As IxleRen.DebugTrace
End Module
