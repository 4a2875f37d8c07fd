' Puts the machine into sleep or hibernation through SetSuspendState in PowrProf.dll and returns
' its result.
Imports System.Runtime.InteropServices                      'アンマネージドコード用

Module ms_suspend

	'-------------------------------------------------------------------------------
	Declare Function SetSuspendState Lib "PowrProf.dll" (ByVal Hibernate As Integer, ByVal ForceCritical As Integer, ByVal DisableWakeEvent As Integer) As Integer
	'W2K以降

	Public Function GoSuspend(Optional ByVal Hibernate As Boolean = False) As Integer
        Dim Hiber, rtnDWORD As Integer
        ' The Boolean becomes 1 or 0 for the API; critical and wake-event arguments stay 0.
        Hiber = 0 : If Hibernate Then Hiber = 1
        rtnDWORD = SetSuspendState(Hiber, 0, 0)
		Return rtnDWORD
	End Function

End Module
