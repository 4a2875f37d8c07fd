Option Explicit On
Imports System.Text
Imports System.IO
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Threading


<System.ComponentModel.DefaultEventAttribute("KeyPress")> Public Class VBPiece
	Inherits System.ComponentModel.Component


	Public Event KeyPress(ByVal Sender As Object, ByVal e As KeyPressEventArgs)
	Dim Timer1 As New System.Timers.Timer()

	Const BUFFSIZE As Int32 = 6400
	Public pceLCD As Graphics
	Private pceLCDimg As Bitmap

	Private isInit2 As Boolean 'Class Initialized?
	Private isPortInit2 As Boolean
	Private isWavePlay2 As Boolean
	Private isPaint As Boolean


	Dim pceN As Int32
	Dim vbuff_adr As Int32
	Dim clrMode As Byte
	Dim hPUC As IntPtr
	Dim fWait As Boolean
	Dim GPD(3) As Int32

	Dim hDsp As IntPtr


	Const WidthPx As Int32 = 128

	Private Const PIECE_DEF_WAITN As Int32 = -1
	Private Const PIECE_MAX_DEVICES As Int32 = &H16

	Const PW_TYPE_8BITPCM As Byte = 0
	Const PW_TYPE_16BITPCM As Byte = 1
	Const PW_TYPE_CONT As Byte = &H10
	Private Const BLKS = 5
	Private Const WCH = 0
	Private Const USEMEMADR As Int32 = &H130000

	''' <summary>
	''' Sequential layout of 1+1+2+4+4+4+4 bytes gives the 20-byte header written ahead of each
	''' block.
	''' </summary>
	Private Structure PCEWAVEINFO
		Dim stat As Byte
		Dim type As Byte
		Dim resv As Int16
		Dim pData As Int32
		Dim len As Int32
		Dim pNext As Int32
		Dim pfEndProc As Int32
	End Structure

	Private Declare Function ismCmdR Lib "pieceif.dll" Alias "_ismCmdR@16" (ByVal ptr1 As IntPtr, ByVal len1 As Int32, ByVal ptr2 As IntPtr, ByVal len2 As Int32) As Int32
	Private Declare Function ismCmdW Lib "pieceif.dll" Alias "_ismCmdW@16" (ByVal ptr1 As IntPtr, ByVal len1 As Int32, ByVal ptr2 As IntPtr, ByVal len2 As Int32) As Int32
	Private Declare Function ismWriteMem Lib "pieceif.dll" Alias "_ismWriteMem@12" (ByVal pBuff As IntPtr, ByVal adrs As Int32, ByVal length As Int32) As Int32
	Private Declare Function ismWriteMemInt Lib "pieceif.dll" Alias "_ismWriteMem@12" (ByVal pBuff As Int32, ByVal adrs As Int32, ByVal length As Int32) As Int32
	Private Declare Function ismPFFSWrite Lib "pieceif.dll" Alias "_ismPFFSWrite@8" (ByVal pceFn As String, ByVal pcFn As String) As Int32
	Private Declare Function ismUCOpen Lib "pieceif.dll" Alias "_ismUCOpen@4" (ByVal pucs As IntPtr) As Int32
	Private Declare Function ismUCClose Lib "pieceif.dll" Alias "_ismUCClose@0" () As Int32
	Private Declare Function ismUCGetStat Lib "pieceif.dll" Alias "_ismUCGetStat@4" (ByVal pucs As IntPtr) As Int32
	Private Declare Function ismUCWrite Lib "pieceif.dll" Alias "_ismUCWrite@8" (ByVal ptr As IntPtr, ByVal length As Int32) As Int32
	Private Declare Function ismUCRead Lib "pieceif.dll" Alias "_ismUCRead@8" (ByVal ptr As IntPtr, ByVal length As Int32) As Int32
	Private Declare Function ismWriteSrfFile Lib "pieceif.dll" Alias "_ismWriteSrfFile@8" (ByVal FileName As String, ByVal Run As Int32) As Int32
	Private Declare Function ismInitEx Lib "pieceif.dll" Alias "_ismInitEx@8" (ByVal devno As Int32, Optional ByVal waitn As Int32 = PIECE_DEF_WAITN) As Int32
	Private Declare Function ismExitEx Lib "pieceif.dll" Alias "_ismExitEx@4" (ByVal devno As Int32) As Int32
	Private Declare Function ismSelect Lib "pieceif.dll" Alias "_ismSelect@4" (ByVal devno As Int32) As Int32


	Private Function getUSBState(ByVal N As Int32) As Int32
		Dim ret As Int32
		Dim ret2 As Int32
		Dim hPUC As IntPtr
		Dim st As Byte

		' Returns 0 while audio or painting is in progress. N outside 1..4 also gives 0.
		If (isWavePlay2 = False) And (isPaint = False) Then
			hPUC = Marshal.AllocHGlobal(28)
			ret2 = ismUCOpen(hPUC)

			Select Case N
				Case 1
					st = Marshal.ReadByte(hPUC, 0)
				Case 2
					st = Marshal.ReadByte(hPUC, 1)
				Case 3
					st = Marshal.ReadByte(hPUC, 2)
				Case 4
					st = Marshal.ReadByte(hPUC, 3)
			End Select


			Marshal.FreeHGlobal(hPUC)

			ret = st
		End If

		getUSBState = ret
	End Function

	Public ReadOnly Property isWavePlay() As Boolean
		' Return current parameter value
		Get
			isWavePlay = isWavePlay2
		End Get
	End Property


	Public ReadOnly Property isPortInit() As Boolean
		' Return current parameter value
		Get
			isPortInit = isPortInit2
		End Get
	End Property

	Public ReadOnly Property isInit() As Boolean
		' Return current parameter value
		Get
			isInit = isInit2
		End Get
	End Property

	Public Sub pcePortInit(ByVal p1 As Int32, ByVal p2 As Int32, ByVal p3 As Int32, ByVal p4 As Int32, ByVal p5 As Int32)
		Dim hwptr As IntPtr
		Dim ret As Int32

		If isInit2 = False Then
			Exit Sub
		End If

		hwptr = Marshal.AllocHGlobal(6) 'Register#(1) + P1-4(4)

		' Command 2 followed by the five parameters. The 0.2 s sleep gives the device time before
		' the next command.
		Marshal.WriteByte(hwptr, 0, &H2)
		Marshal.WriteByte(hwptr, 1, CByte(p1))
		Marshal.WriteByte(hwptr, 2, CByte(p2))
		Marshal.WriteByte(hwptr, 3, CByte(p3))
		Marshal.WriteByte(hwptr, 4, CByte(p4))
		Marshal.WriteByte(hwptr, 5, CByte(p5))

		SyncLock Timer1
			ret = ismSelect(pceN)
			ret = ismUCWrite(hwptr, 6)
		End SyncLock
		isPortInit2 = True

		Thread.Sleep(200) 'Wait 0.2 sec

		Marshal.FreeHGlobal(hwptr)
	End Sub


	Public Function pcePortGet(ByVal port As Int32) As Int32
		Dim ret As Int32
		Dim hwptr As IntPtr
		Dim r As Int32

		If isPortInit2 = False Then
			Exit Function
		End If

		hwptr = Marshal.AllocHGlobal(6)

		' Command 3 asks for the port value; the reply arrives through the timer into GPD.
		Marshal.WriteByte(hwptr, 0, &H3)
		Marshal.WriteByte(hwptr, 1, CByte(port))
		SyncLock Timer1
			ret = ismSelect(pceN)
			ret = ismUCWrite(hwptr, 6)
		End SyncLock
		' Spins until Timer1_Tick sees reply code 3. The timer must be running, so this only
		' returns after pceInit.
		Do While fWait = True
		Loop

		r = GPD(1)

		Thread.Sleep(200) 'Wait 0.2 sec
		' Re-arms polling, which Timer1_Tick skips while fWait is False.
		fWait = True

		Marshal.FreeHGlobal(hwptr)

		pcePortGet = r
	End Function

	Public Sub pcePortSet(ByVal port As Int32, ByVal data As Int32)
		Dim ret As Int32
		Dim hwptr As IntPtr

		If isPortInit2 = False Then
			Exit Sub
		End If

		hwptr = Marshal.AllocHGlobal(6) 'Register#(1) + P1-4(4)

		' Command 4: port number, then the data byte.
		Marshal.WriteByte(hwptr, 0, &H4)
		Marshal.WriteByte(hwptr, 1, CByte(port))
		Marshal.WriteByte(hwptr, 2, CByte(data))
		SyncLock Timer1
			ret = ismSelect(pceN)
			ret = ismUCWrite(hwptr, 6)
		End SyncLock

		Thread.Sleep(200) 'Wait 0.2 sec

		Marshal.FreeHGlobal(hwptr)
	End Sub


	Public Function pceWriteFile(ByVal pcFileName As String, Optional ByVal pceFileName As String = "") As Int32
		Dim ret As Int32

		' Returns 10001 if the PC file is missing and 10002 if audio or painting is busy.
		If File.Exists(pcFileName) Then
			If (isWavePlay2 = False) And (isPaint = False) Then
				If pceFileName = "" Then
					pceFileName = Path.GetFileName(pcFileName).ToLower
				End If

				ret = pceWriteFile0(pcFileName, pceFileName)
			Else
				ret = 10002
			End If
		Else
			ret = 10001
		End If

		pceWriteFile = ret
	End Function


	Private Function pceWriteFile0(ByVal pcFn As String, ByVal pceFn As String) As Int32
		Dim ret As Int32

		' Polling is stopped during the transfer; afterwards a link that was set up is set up again
		' and the screen redrawn. The lock waits for a poll that is running.
		Dim wasInit As Boolean = isInit2
		SyncLock Timer1
			ret = ismSelect(pceN)
			isInit2 = False

			Timer1.Enabled = False

			ret = ismPFFSWrite(pceFn, pcFn)

			If wasInit AndAlso pceInitialize() = 0 Then
				Timer1.Enabled = True
				isInit2 = True
			End If
		End SyncLock
		pcePaint()

		pceWriteFile0 = ret
	End Function

	Private Sub ismGetWaveStat(ByVal ch As Int32, ByRef ret As Int32)
		Dim eret As Int32
		Dim wbuf(3) As Byte
		Dim RPointer As IntPtr

		RPointer = Marshal.AllocHGlobal(4)

		wbuf(0) = &H6
		wbuf(1) = ch

		Marshal.Copy(wbuf, 0, RPointer, 4)

		eret = ismSelect(pceN)
		eret = ismCmdR(RPointer, 2, RPointer, 2)

		If eret = -1 Then
			Marshal.FreeHGlobal(RPointer)
			Exit Sub
		End If

		' Bytes 2 and 3 were zeroed by the copy, so the result is the two bytes returned. On -1,
		' ret keeps the caller's previous value.
		ret = Marshal.ReadInt32(RPointer)

		Marshal.FreeHGlobal(RPointer)
	End Sub

	Private Sub ismWaveOut(ByVal ch As Int32, ByVal adrs As Int64)
		Dim RPointer As IntPtr
		Dim ByteData(7) As Byte

		RPointer = Marshal.AllocHGlobal(8)


		ByteData(0) = &H7
		ByteData(1) = ch

		ByteData(2) = adrs And &HFF
		ByteData(3) = (adrs And &HFF00L) / &HFFL
		ByteData(4) = (adrs And &HFF0000L) / &HFF00L
		ByteData(5) = (adrs And &HFF000000) / &HFF0000L

		Marshal.Copy(ByteData, 0, RPointer, 8)

		Dim ret As Int32
		ret = ismSelect(pceN)
		' Six bytes: command 7, channel, then the address bytes.
		ret = ismCmdW(RPointer, 6, New IntPtr(0), 0)

		Marshal.FreeHGlobal(RPointer)

	End Sub


	Private Sub pceGetPieceData()
		Dim ret As Int32
		Dim hpuc2 As IntPtr
		Dim hdata As IntPtr

		hpuc2 = Marshal.AllocHGlobal(28)

		' Cleared first so a tick with no pending data matches no case in Timer1_Tick.
		GPD(0) = 0

		ret = ismSelect(pceN)
		ret = ismUCGetStat(hpuc2)

		' A zero in status byte 1 means the device has nothing to send.
		If Marshal.ReadByte(hpuc2, 1) = 0 Then
		Else
			hdata = Marshal.AllocHGlobal(3) 'Read:|-Ready-|-Data Size-|-Data\

			'read
			ret = ismSelect(pceN)
			ret = ismUCRead(hdata, 3)

			Dim i As Int32

			For i = 0 To 2
				GPD(i) = Marshal.ReadByte(hdata, i)
			Next

			Marshal.FreeHGlobal(hdata)
		End If
		Marshal.FreeHGlobal(hpuc2)
	End Sub


	Private Function NumberText(ByRef DT As Array) As String
		Dim enc As ASCIIEncoding = New ASCIIEncoding
		Dim ret As String

		ret = enc.GetString(DT)

		If Char.IsNumber(ret, 0) = False Then
			ret = ""
		End If

		NumberText = ret
	End Function

	Private Function pceInitialize() As Int32
		Dim ret As Int32
		Dim ret2 As Int32
		Dim i As Int32
		Dim bdata(11) As Byte
		Dim szstr As String
		Dim FPath As String = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)
		Dim hdata As IntPtr


		ret = -1


		' Returns -1 without touching the device if pce_usb.srf is not beside this assembly.
		If File.Exists(FPath + "\" + "pce_usb.srf") = True Then

			ret = ismInitEx(pceN)

			If ret = 0 Then
				hdata = Marshal.AllocHGlobal(12)

				' A link set up again, after a file write, keeps its buffer and screen image.
				If pceLCDimg Is Nothing Then hPUC = Marshal.AllocHGlobal(28)

				'
				'init buffer
				'
				For i = 0 To 11
					Marshal.WriteByte(hdata, i, 0)
				Next i


				For i = 0 To &H1B
					Marshal.WriteByte(hPUC, i, 0)
				Next i


				'1bit version
				If pceLCDimg Is Nothing Then
					pceLCDimg = New Bitmap(WidthPx, 88)
					pceLCD = Graphics.FromImage(pceLCDimg)
					pceLCD.Clear(Color.White)
				End If


				ret2 = ismUCOpen(hPUC)
				ret = ismWriteSrfFile(FPath + "\" + "pce_usb.srf", 1)
				ret = ismUCRead(hdata, 12)

				Thread.Sleep(200) 'Wait 0.2 sec


				Marshal.Copy(hdata, bdata, 0, 12)
				' The device replies with the video buffer address as ASCII decimal text; a reply
				' not starting with a digit fails the init with -1.
				szstr = NumberText(bdata)
				If szstr = vbNullString Then
					ret = -1
					ret2 = ismUCClose()
					ret2 = ismExitEx(pceN)
				Else
					vbuff_adr = CType(szstr, Int32)
				End If

				Marshal.FreeHGlobal(hdata)

			Else
				'Not Found Device
				ret2 = ismExitEx(pceN)
			End If
		End If

		pceInitialize = ret

	End Function

	Public Sub pceExit()
		Dim ret As Int32

		If isInit2 = False Then
			Exit Sub
		End If

		Dim other As IntPtr
		' The lock waits for a poll that is running.
		SyncLock Timer1
			Timer1.Enabled = False
			isInit2 = False


			other = Marshal.AllocHGlobal(6)

			' Sent before closing so the device leaves the USB command mode started by pceInitialize.
			Marshal.WriteByte(other, 0, &HFE)	'Return UC-CMD

			ret = ismSelect(pceN)
			ret = ismUCWrite(other, 6)

			ret = ismUCClose()

			ret = ismExitEx(pceN)
		End SyncLock

		Marshal.FreeHGlobal(hDsp)
		Marshal.FreeHGlobal(hPUC)
		Marshal.FreeHGlobal(other)

		pceLCDimg.Dispose()
		pceLCD.Dispose()
		pceLCDimg = Nothing

	End Sub

	Public Function pceInit(ByVal pceNo As Int32, Optional ByVal ColorMode As Int32 = 0) As Int32
		Dim ret As Int32
		' A second call returns 0 without reinitializing.
		If isInit2 = True Then
			Exit Function
		End If

		pceN = pceNo
		clrMode = ColorMode
		ret = pceInitialize()

		If ret = 0 Then
			hDsp = Marshal.AllocHGlobal(WidthPx * 88)
			isInit2 = True
			isWavePlay2 = False
			fWait = True
			Timer1.Enabled = True
		End If

		pceInit = ret
	End Function

	Public Sub pcePaint()
		Dim ret As Int32
		Dim hbuff As IntPtr
		Dim bt As Byte
		Dim x As Int32
		Dim y As Int32

		If isInit2 = False Then
			Exit Sub
		End If

		' Waits for any paint already running; the timer also skips polling while isPaint is set.
		Do While isPaint = True
		Loop

		' Taken while no poll runs, so the timer skips polling until the paint is done.
		SyncLock Timer1
			isPaint = True
		End SyncLock

		'
		'1bit version
		'
		For y = 0 To 87
			For x = 0 To (WidthPx - 1)
				' Inverting and summing R, G and B gives 0..765; dividing by 192 maps that to
				' levels 0..3. For example white is 0, black is 765\192 = 3, and mid gray
				' (128,128,128) is 381\192 = 1.
				bt = CByte((((&HFF Xor pceLCDimg.GetPixel(x, y).R) + (&HFF Xor pceLCDimg.GetPixel(x, y).G) + (&HFF Xor pceLCDimg.GetPixel(x, y).B))) \ &HC0)
				Marshal.WriteByte(hDsp, x + (y * WidthPx), bt)
			Next
		Next

		hbuff = Marshal.AllocHGlobal(6)
		Marshal.WriteByte(hbuff, 0, &H1)	'Send IPL Cmd: |-Select-|-0x01-|

		ret = ismSelect(pceN)
		' 128 x 88 pixels at one byte each is 11264 = &H2C00 bytes, the full size of hDsp.
		ret = ismWriteMem(hDsp, vbuff_adr, &H2C00)
		ret = ismUCWrite(hbuff, 6)
		ret = ismUCWrite(hbuff, 6)

		Marshal.FreeHGlobal(hbuff)

		isPaint = False

	End Sub

	Public Sub pceWavePlay(ByVal FileName As String)
		Dim ret As Int32
		Dim ret2 As Int32

		Dim headerSize As Int32
		Dim PW As PCEWAVEINFO
		Dim len As Int32
		Dim data(BUFFSIZE - 1) As Byte
		Dim wp As IntPtr
		Dim cwp As IntPtr
		Dim StcP As Int32
		Dim BLKofs As Int32
		Dim BLK As Int32 = 0

		If File.Exists(FileName) = False Then
			Exit Sub
		End If

		If isWavePlay2 = True Then
			Exit Sub
		End If

		SyncLock Timer1
			isWavePlay2 = True
		End SyncLock

		Dim fs As FileStream = New FileStream(FileName, FileMode.Open, FileAccess.Read)
		' Skips the 44-byte canonical WAV header, so the data is taken as raw 16-bit PCM.
		fs.Seek(44, SeekOrigin.Begin)

		headerSize = 20
		cwp = Marshal.AllocHGlobal(BUFFSIZE)
		wp = Marshal.AllocHGlobal(headerSize)


		Do
			' Blocks rotate through BLKS slots of 6420 bytes from USEMEMADR. For example slot 2
			' starts at &H130000 + 12840.
			StcP = USEMEMADR + (BLK * (BUFFSIZE + headerSize))

			BLK = BLK + 1
			If BLK >= BLKS Then
				BLK = 0
			End If

			'Read data
			len = fs.Read(data, 0, BUFFSIZE)
			' SEND header
			PW.pData = StcP + headerSize

			' 6400 bytes of 16-bit samples is 3200 samples; the last block holds what was read.
			PW.len = len \ 2
			PW.type = PW_TYPE_CONT Or PW_TYPE_16BITPCM
			PW.stat = 0

			PW.pNext = 0
			ret = ismSelect(pceN)

			'Copy header
			Marshal.StructureToPtr(PW, wp, True)
			' The header must reach device memory before the block is queued with ismWaveOut.
			ismWriteMem(wp, StcP, headerSize)

			'Send Write Cmd
			BLKofs = PW.pData

			'Copy wav data
			Marshal.Copy(data, 0, cwp, BUFFSIZE)

			ret = ismSelect(pceN)
			ismWriteMem(cwp, BLKofs, BUFFSIZE)

			'Check IPL state(s)
			Do

				ismGetWaveStat(WCH, ret2)

				' A block is queued only once the channel status is below BLKS - 1. DoEvents keeps
				' the UI responsive while waiting.
				If ret2 < BLKS - 1 Then
					ismWaveOut(WCH, StcP)
					Exit Do
				End If

				System.Windows.Forms.Application.DoEvents()

			Loop

			StcP = StcP Xor data.GetLength(0) + headerSize

			If fs.Length = fs.Position Then
				Exit Do
			End If

		Loop

		fs.Close()

		Marshal.FreeHGlobal(cwp)
		Marshal.FreeHGlobal(wp)

		isWavePlay2 = False

	End Sub

	''' <summary>
	''' System.Timers.Timer raises Elapsed on a thread pool thread, so KeyPress handlers run off the
	''' UI thread.
	''' </summary>
	Private Sub Timer1_Tick(ByVal eventSender As Object, ByVal eventArgs As System.Timers.ElapsedEventArgs)
		Dim isData As Int32

		' One poll at a time, and none while a device command holds the lock.
		SyncLock Timer1
			If (isWavePlay2 = False) And (isPaint = False) And (fWait = True) Then
				pceGetPieceData()	'Always Post 4byte Length Packet

				' Code 1 carries a key in GPD(1); code 3 is the reply to pcePortGet and releases
				' its wait.
				Select Case GPD(0)
					Case 1
						isData = GPD(1)
					Case 3
						fWait = False
				End Select
			End If
		End SyncLock
		' Raised after the lock, so that a handler may call the device.
		If (isData <> 0) Then
			RaiseEvent KeyPress(Me, New KeyPressEventArgs(isData))
		End If
	End Sub

	Public Sub New()
		isInit2 = False
		Timer1.Enabled = False
		Timer1.Interval = 50
		AddHandler Timer1.Elapsed, AddressOf Timer1_Tick
	End Sub


	<System.Runtime.InteropServices.ProgId("KeyPressEventArgs_NET.KeyPressEventArgs")> Public NotInheritable Class KeyPressEventArgs
		Inherits System.EventArgs
		Public KeyCode As Int32
		Public Sub New(ByVal KeyCode As Int32)
			MyBase.New()
			Me.KeyCode = KeyCode
		End Sub
	End Class

End Class
