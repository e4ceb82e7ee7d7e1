' Stand-in for the application framework's tools: only what the library calls.

Namespace Tools

	Public Class Common
		''' <summary>
		''' True for a physical network adapter (Ethernet or wireless).
		''' </summary>
		Public Shared Function IsValidInterfaceType(ByVal NetInterface As NetworkInterface) As Boolean
			Return NetInterface.NetworkInterfaceType = NetworkInterfaceType.Ethernet OrElse NetInterface.NetworkInterfaceType = NetworkInterfaceType.Wireless80211
		End Function
	End Class

End Namespace
