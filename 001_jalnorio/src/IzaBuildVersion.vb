' Keeps the library's version text visible only inside this assembly.
Option Strict On
Option Explicit On
Imports System.Reflection

Module IzaBuildVersion
  Friend Const JalnoRioDllVersion As String = "jalnorio.dll : ver 1.3.56 build 20261114-171509"

End Module
