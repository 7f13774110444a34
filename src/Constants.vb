' Declares byte-backed enumerations for to-do task kinds and lifecycle states, plus a shared
' required-field message string.
Option Strict On
Option Explicit On
Option Infer Off

Partial Module LnxModule

    Public NotInheritable Class Constants

        ''' <summary>
        ''' Members start at 1, so a default zero value matches no defined kind.
        ''' </summary>
        Public Enum ToDoType As Byte
            KS_Suspend = 1
            KS_Stop = 2
            KS_Start = 3
            KS_Clean = 4
            SetMapping = 5
            ChangeRegs = 6
            SysInfoReports = 7
        End Enum

        Public Enum ToDoState As Byte
            Created = 1
            Running = 2
            Completed = 3
        End Enum

        Public Const RequiredField As String = "Обязательное поле"

    End Class

End Module
