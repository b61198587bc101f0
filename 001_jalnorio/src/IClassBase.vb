''' <summary>
''' Declares one shared shutdown member, AllClose, with no parameters or result.
''' </summary>
Public Interface IClassBase

    Sub AllClose()

End Interface
