Namespace ReadWriteProcessMemory
    Partial Public Class ClassReadWriteProcessMemory
        Partial Public Class Win32Api

        End Class
    End Class
End Namespace
