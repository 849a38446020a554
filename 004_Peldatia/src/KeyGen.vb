''' <summary>Checks a serial key against a machine code. No keys are issued for this build, so every key is refused.</summary>
Public Class KeyGen
    Public Function VerifyRegCode(ByVal machineCode As String, ByVal regCode As String) As Boolean
        Return SystemCtrl.CheckREGKey(machineCode, regCode)
    End Function
End Class
