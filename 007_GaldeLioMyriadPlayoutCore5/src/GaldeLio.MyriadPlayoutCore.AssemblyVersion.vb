' Holds the assembly version string as a constant on the partial AssemblyInfo class.
Partial Class AssemblyInfo
    Public Const Version = "5.32.23131.800"
End Class
