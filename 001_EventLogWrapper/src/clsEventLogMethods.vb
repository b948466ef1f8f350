' COM dispatch interface exposing the two log methods that clsEventLog implements.
Imports System.Runtime.InteropServices

<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)>
Public Interface clsEventLogMethods
    Function LogEvents() As Boolean
    Function ClearLog() As Boolean
End Interface
