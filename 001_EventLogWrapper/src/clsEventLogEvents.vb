' Outgoing COM event interface, whose single member mirrors clsEventLog's CMAXEventLog event
' signature.
Imports System.Runtime.InteropServices

<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)>
Public Interface clsEventLogEvents
    <DispId(1)>
    Sub CMAXEventLog(evt_src As String, evt_id As Integer, evt_name As String, evt_time As String, evt_categoryid As Integer)
End Interface
