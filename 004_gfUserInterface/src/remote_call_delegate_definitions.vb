''' <summary>
''' Assembly-internal delegate signatures for remote calls, grouped by shape: no arguments, a
''' Boolean or string argument, and calls returning a Boolean or string, including one that takes a
''' client by reference.
''' </summary>
Friend Delegate Function delgtRemoteCall_ret_bool() As Boolean
Friend Delegate Function delgtRemoteCall_ret_string() As String

#Region " Single Server Calls"
Friend Delegate Sub delgtRemoteCall_bool(ByVal bFlag As Boolean)
Friend Delegate Sub delgtRemoteCall_string(ByVal sString As String)

#End Region

#Region " Multiple Server Calls "
Friend Delegate Function delgtRemoteCall_string_ret_bool(ByVal sString As String) As Boolean
Friend Delegate Function delgtRemoteCall_client_ret_bool( _
    ByRef client As gfInterface.gfComInterface.IClient _
    ) As Boolean

Friend Delegate Sub delgtParamlessRemoteCall()

#End Region
