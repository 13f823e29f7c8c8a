Imports System.Runtime.InteropServices

Module BlepTest
' This Sub Main executes tests specific to the BLEP API
' (blepapi.dll) directly from VB.NET code, without any supporting
' C or C++ code.  "Marshaling" here indicates any syntax that
' defines the interface between VB.NET and unmanaged C types, or
' between VB.NET structures and their C equivalents.  The VB.NET
' code here assumes a direct interface to a "cdecl"-linked DLL.
' This is necessarily different from that employed in linkings
' to DLLs built with other compiler conventions/platforms.

    Public Const TEST_AT_COMMANDS As Boolean = False
    Public NULL As IntPtr = IntPtr.Zero
    Public TIMEOUT_TX As UInt32 = 2000
    Public TIMEOUT_RX As UInt32 = 5000
    Const BLEPAPI_DLL As String = "blepapi.dll"
    Dim ATEOS As String = vbCr
    <MarshalAs(UnmanagedType.FunctionPtr)> _
    Dim NoCallback As Object     'method signature as necessary
    Dim SessID As IntPtr = Nothing   'instance of BLEPSessionID

' Enum types used in declarations must be available to the declarations:
    Public Enum BLEPErr As Int32
 ' The following values are identical for any defined error condition:
        OK = 0
 ' general codes:
        Fatal       ' = OK + 1
        Assert      ' = Fatal + 1
        OS  ' = Assert + 1
 ' special subsystem codes:
        Library ' = OS + 1
        BLE ' = Library + 1
 ' specific codes:
        Param   ' = BLE + 1
        MemAlloc    ' = Param + 1
        ObjectBad   ' = MemAlloc + 1
        Conflict    ' = ObjectBad + 1
        SizeOverflow    ' = Conflict + 1
        RxOverflow  ' = SizeOverflow + 1
        Corrupt ' = RxOverflow + 1
        Disconn ' = Corrupt + 1
        Timeout ' = Disconn + 1
' The following values mark error conditions unique to the library:
 ' codes required with Callback interfaces:
        Pending = &H1000
 ' Codes unique to session & transmit/receive transactions:
        NoXact  ' = Pending + 1
        Busy    ' = NoXact + 1
        CmdBad  ' = Busy + 1
        UPPER = Pending
    End Enum
    Public Enum BLEPLinkEvent As Int32
        Connect
        Disconnect 'or rejection
        Bonding
    End Enum
    Public Enum BLEPFrameType As Int32
        CmdSess
        CmdApp
        Data
        Resp
    End Enum
    Public Enum BLEPFrameDirec As Int32
        Tx
        Rx
    End Enum
    Public Enum BLEPATCmdScope As Int32
    ' RF module AT programming & discovery scope:
        NOP = 0
        Master  ' = NOP + 1
        Slave   ' = Master + 1
        Dual    ' = Slave + 1 'or no binding requirements
    End Enum

    Public Enum PPSMsgType As Int32
        ACK = &H5A  'unsigned byte &H5A; pps_ack if compiled as C
        NACK = &HA5 'pps_nack in C
        AreYouThere = &H91  'pps_are_you_there in C
        ReadEEPROM16 = &HB1 '(pps_read_eeprom + 1) as byte in C if PPS128 is defined
        ReadEEPROM64 = &HB3 '+1 w/ PPS320 on
        ReadEEPROM128 = &HB4    'pps_read_eeprom in C
        ReadEEPROM256 = &HB8    '+3->4
        WriteEEPROM16 = &HB2
        WriteEEPROM128 = &HB5
        WriteEEPROM256 = &HB9
        NOP = &HFF  'terminator; used as separator
    End Enum

    Public Structure BLEPDeviceRoster
        Dim devcount As UInt32
        Dim devices As IntPtr
    End Structure

' NOTE!!!:  By-value strings in declarations are automatically
' marshaled to "LPStr" strings upon invocation;  therefore it need NOT
' be expressly declared as such in the DllImport (saves the hassle of
' "StrPtr()" upon invocation):
    <DllImport(BLEPAPI_DLL, CallingConvention:=CallingConvention.Cdecl)> _
    Public Function BLEPOS_GetError() As BLEPErr

    End Function
    <DllImport(BLEPAPI_DLL, CallingConvention:=CallingConvention.Cdecl)> _
    Public Function BLEPOS_GetErrorText(ByVal errcode As BLEPErr) As String

    End Function
    <DllImport(BLEPAPI_DLL, CallingConvention:=CallingConvention.Cdecl)> _
    Public Function BLEP_LibGetVersion() As IntPtr
    End Function

    <DllImport(BLEPAPI_DLL, CallingConvention:=CallingConvention.Cdecl)> _
    Public Function BLEP_Scan(ByRef DeviceRoster As BLEPDeviceRoster) As BLEPErr

    End Function
    <DllImport(BLEPAPI_DLL, CallingConvention:=CallingConvention.Cdecl)> _
    Public Function BLEP_GetRoster() As <MarshalAs(UnmanagedType.LPStruct)> BLEPDeviceRoster

    End Function
    <DllImport(BLEPAPI_DLL, CallingConvention:=CallingConvention.Cdecl)> _
    Public Function BLEP_GetDevice(ByVal device_index As UInt32) As IntPtr

    End Function
    <DllImport(BLEPAPI_DLL, CallingConvention:=CallingConvention.Cdecl)> _
    Public Function BLEP_DeviceGetPeerAddr(ByVal deviceID As IntPtr) As IntPtr

    End Function

    <DllImport(BLEPAPI_DLL, CallingConvention:=CallingConvention.Cdecl)> _
    Public Function BLEP_Connect(ByRef connid As IntPtr, ByVal sessid As IntPtr, _
      ByVal deviceid As IntPtr, ByVal timeout_tx As UInt32, _
      ByVal timeout_rx As UInt32) As BLEPErr

    End Function
    <DllImport(BLEPAPI_DLL, CallingConvention:=CallingConvention.Cdecl)> _
    Public Function BLEP_ConnActive(ByVal connid As IntPtr) As IntPtr

    End Function
    <DllImport(BLEPAPI_DLL, CallingConvention:=CallingConvention.Cdecl)> _
    Public Function BLEP_Disconnect(ByVal connid As IntPtr) As BLEPErr

    End Function
    <DllImport(BLEPAPI_DLL, CallingConvention:=CallingConvention.Cdecl)> _
    Public Function BLEP_SetEventHandler(ByVal deviceid As IntPtr, _
       ByVal eventhandler As BLEPEventCallback) As BLEPErr

    End Function

    <UnmanagedFunctionPointer(CallingConvention.Cdecl)> _
    Public Delegate Sub BLEPEventCallback(ByRef deviceID As IntPtr, ByRef linkevent As BLEPLinkEvent)

    <DllImport(BLEPAPI_DLL, CallingConvention:=CallingConvention.Cdecl)> _
    Public Function BLEP_SessOpen(ByRef sessid As IntPtr, ByVal connid As IntPtr) As BLEPErr

    End Function
    <DllImport(BLEPAPI_DLL, CallingConvention:=CallingConvention.Cdecl)> _
    Public Function BLEP_SessActive(ByVal sessid As IntPtr) As IntPtr

    End Function

    <DllImport(BLEPAPI_DLL, CallingConvention:=CallingConvention.Cdecl)> _
    Public Function BLEP_SessXactActive(ByVal sessid As IntPtr) As IntPtr

    End Function
    <DllImport(BLEPAPI_DLL, CallingConvention:=CallingConvention.Cdecl)> _
    Public Function BLEP_SessClose(ByVal sessid As IntPtr) As BLEPErr

    End Function

    <DllImport(BLEPAPI_DLL, CallingConvention:=CallingConvention.Cdecl)> _
    Public Function BLEP_SendCmd(ByVal sessid As IntPtr, ByRef cmd As Byte, _
       ByVal cmdsize As UInt32, ByVal framehandler As BLEPFrameCallback) As BLEPErr

    End Function
    <DllImport(BLEPAPI_DLL, CallingConvention:=CallingConvention.Cdecl)> _
    Public Function BLEP_SendData(ByVal sessid As IntPtr, ByRef data As Byte, _
       ByVal datasize As UInt32, ByVal framehandler As BLEPFrameCallback) As BLEPErr

    End Function
    <DllImport(BLEPAPI_DLL, CallingConvention:=CallingConvention.Cdecl)> _
    Public Function BLEP_GetFrame(ByVal sessid As IntPtr, ByVal xferdirec As BLEPFrameDirec, _
       ByRef frametype As BLEPFrameType, ByRef buffer As IntPtr, ByRef buffsize As UInt32, _
       ByVal framehandler As BLEPFrameCallback) As BLEPErr

    End Function

    <UnmanagedFunctionPointer(CallingConvention.Cdecl)> _
    Public Delegate Sub BLEPFrameCallback(ByVal sessid As IntPtr, ByVal errcode As BLEPErr, _
       ByVal frametype As BLEPFrameType, ByVal content As IntPtr, ByVal contentsize As UInt32)

    <DllImport(BLEPAPI_DLL, CallingConvention:=CallingConvention.Cdecl)> _
    Public Function BLEP_ExecATCmd(ByVal sessid As IntPtr, ByVal cmd As String, _
       ByVal scope As BLEPATCmdScope, ByVal framehandler As BLEPFrameCallback) As BLEPErr

    End Function

    Private Sub printerr(ByVal text As String)
        Console.Error.WriteLine(text)
    End Sub

    Private Sub die(ByVal apierr As BLEPErr, Optional ByVal diag As String = "")
        Dim msg As String = "TEST FAILURE: "
        If Len(diag) > 0 Then msg &= diag & ": "
        ' Codes below UPPER (the general and specific codes, 0 to 14) print in decimal, and
        ' library codes print in hex. For example, Timeout prints "#14" and Busy prints "0x00001002".
        ' The inner Format only chooses the pattern for the outer one.
        msg &= String.Format(String.Format("API error #{0}", _
            If(apierr < BLEPErr.UPPER, "{0:d}", "0x{0:X}")), apierr)
        If apierr = BLEPErr.OS Then
            Dim oserr As Integer = BLEPOS_GetError()
            If oserr <> 0 Then msg &= String.Format(" (Windows error '{0}')", BLEPOS_GetErrorText(-1))
        End If
        printerr(msg)
        ' Only the module-level SessID gets closed here. That is why BLEP_SessOpen writes into
        ' SessID and not into the local sess_id.
        If SessID <> Nothing Then BLEP_SessClose(SessID)
        ' The process exit code is the BLEPErr value, so a script can tell failures apart. With
        ' OK, die only prints and returns to its caller.
        If apierr <> BLEPErr.OK Then Environment.Exit(apierr)
    End Sub

    Private Function to_string(ByVal strptr As IntPtr, ByVal maxlen As Integer) As String
        ' arr(maxlen) holds maxlen+1 bytes, and all of them are read from strptr, so that much
        ' unmanaged memory must be readable.
        Dim arr(maxlen) As Byte
        Marshal.Copy(strptr, arr, 0, arr.Length)
        ' The text is cut at the first zero byte. If no zero byte occurs within the buffer,
        ' lastpos stays 0 and the result is empty.
        Dim lastpos As Integer = 0
        For idx As Integer = 0 To arr.Length - 1
            If arr(idx) = 0 Then
                lastpos = idx
                Exit For
            End If
        Next idx
        Return Left(System.Text.Encoding.ASCII.GetString(arr), lastpos)
    End Function

    Private Function rstrip(ByVal str As String, ByVal ch As Char) As String
        Dim res As String = str
        ' Strips every trailing ch, not just one. An empty or all-ch string becomes "".
        Do While Len(res) > 0 AndAlso res.Chars(Len(res) - 1) = ch
            res = Left(res, Len(res) - 1)
        Loop
        Return res
    End Function

    ''' <summary>
    ''' Little-endian 16-bit split. For example, &amp;H5FC0 gives {&amp;HC0, &amp;H5F}. res(2) has
    ''' three elements, and callers use only the first two.
    ''' </summary>
    Private Function val2(ByVal val As Integer) As Byte()
        Dim res(2) As Byte
        res(0) = CByte(val Mod 256L)    'LSB
        res(1) = CByte((val >> 8) Mod 256L)   'MSB
        Return res
    End Function

    ''' <summary>
    ''' Plain byte sum of arr(offs) to arr(offs+len-1), kept to 16 bits. The 128-byte pattern
    ''' &amp;HFF..&amp;H80 sums to 24512 = &amp;H5FC0, giving &amp;HC0, &amp;H5F. The 256-byte
    ''' pattern &amp;HFF..&amp;H00 sums to 32640 = &amp;H7F80, giving &amp;H80, &amp;H7F.
    ''' </summary>
    Private Function checksum2(ByVal arr() As Byte, ByVal offs As Integer, _
       ByVal len As Integer) As Byte()
        Dim sum As Integer = 0
        For idx As Integer = offs To offs + len - 1
            sum += arr(idx)
        Next idx
        Return val2(sum Mod 65536L)  'return 2 LSBytes
    End Function

    Public Sub AT_DoneFunc(ByVal sessid As IntPtr, ByVal errcode As BLEPErr, _
       ByVal frametype As BLEPFrameType, ByVal content As IntPtr, _
       ByVal contentsize As UInt32)
        ' Empty content becomes a lone ATEOS, which rstrip turns into "". So AT_response is never
        ' left holding an earlier reply.
        Dim contstr As String = If(contentsize > 0, to_string(content, contentsize), ATEOS)
        AT_response = rstrip(contstr, ATEOS.Chars(0))
        Console.WriteLine("AT command '{0}'{1} done: errcode={2}, frametype={3}, content='{4}'", _
                          rstrip(AT_command, ATEOS.Chars(0)), _
                          If(frametype = BLEPFrameType.Resp, "", " transmission"), _
                          errcode, frametype, AT_response)
        ' Runs inside the DLL's callback, so a failing code ends the whole process from there.
        If errcode <> BLEPErr.OK AndAlso errcode <> BLEPErr.Pending Then
            die(errcode)
        End If
    End Sub
    Dim AT_command As String = ""
    Dim AT_response As String = ""
    ' The library keeps the handler of a Pending command and calls it later, so the delegate it
    ' is given must live on in a field; a temporary one could be collected before that call.
    Dim AT_DoneCallback As BLEPFrameCallback = AddressOf AT_DoneFunc

    Public Sub PPS_DoneFunc(ByVal sessid As IntPtr, ByVal errcode As BLEPErr, _
       ByVal frametype As BLEPFrameType, ByVal content As IntPtr, _
       ByVal contentsize As UInt32)
        If contentsize > 0 Then
            ReDim PPS_response(contentsize - 1)     'zero-based UBound
            Marshal.Copy(content, PPS_response, 0, contentsize)
            ' Byte 0 of every PPS reply is the message tag (ACK &H5A / NACK &HA5). Data, if any,
            ' starts at index 1.
            PPS_respmsgtype = PPS_response(0)
        Else
            ' An empty frame leaves PPS_response untouched but zeroes the tag. A tag check after
            ' it then fails instead of passing on a stale ACK.
            PPS_respmsgtype = 0 'cleanup
        End If
        Console.WriteLine("PPS command{0} done: errcode={1}, frametype={2}, message tag={3}, contentsize={4}", _
            If(frametype = BLEPFrameType.Resp, "", _
               If(frametype = BLEPFrameType.Data, " data reception", " transmission")), _
            errcode, frametype, If(contentsize > 0, _
            String.Format("0x{0:X}", PPS_response(0)), "<none>"), contentsize)
        If errcode <> BLEPErr.OK AndAlso errcode <> BLEPErr.Pending Then
            die(errcode)
        End If
        ' A CmdApp frame here only reports that the command went out. Requesting the Rx frame with
        ' this same handler chains the reply into PPS_response, and the transaction stays active
        ' until that reply arrives.
        If frametype = BLEPFrameType.CmdApp Then
            BLEP_GetFrame(sessid, BLEPFrameDirec.Rx, NULL, NULL, NULL, PPS_DoneCallback)
        End If
    End Sub
    Dim PPS_response() As Byte
    Dim PPS_respmsgtype As Byte
    Dim PPS_DoneCallback As BLEPFrameCallback = AddressOf PPS_DoneFunc  'kept alive, as AT_DoneCallback

    ''' <summary>
    ''' Polls every 10 ms until the session reports NoXact. Pending keeps waiting, and any other
    ''' code ends the process. The loop has no time limit of its own.
    ''' </summary>
    Public Sub WaitForResponse()
        Dim xacterr As BLEPErr
        Do
            xacterr = BLEP_SessXactActive(SessID)
            If xacterr = BLEPErr.NoXact Then
                Exit Do
            ElseIf xacterr <> BLEPErr.Pending Then
                die(xacterr)
            End If
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    Public Sub Test()
        Dim conn_id As IntPtr = Nothing
        Dim sess_id As IntPtr = Nothing
        Dim cmdbuf() As Byte
        Dim version As String = to_string(BLEP_LibGetVersion(), 8)
        Console.WriteLine("Using DLL Version {0}", version)

        Dim roster As BLEPDeviceRoster
        Dim result As BLEPErr = BLEP_Scan(roster)

        ' Arrays are sized devcount+1, so index devcount is never filled.
        Dim DeviceIDs(roster.devcount) As IntPtr
        Dim BDaddrs(roster.devcount) As String
        Console.WriteLine("Devices found:")
        ' devcount is UInt32, so devcount - 1 is evaluated as Long. With zero devices the loop
        ' runs zero times, and the check below then fails the test.
        For idx As Integer = 0 To roster.devcount - 1
            DeviceIDs(idx) = BLEP_GetDevice(idx)
            BDaddrs(idx) = to_string(BLEP_DeviceGetPeerAddr(DeviceIDs(idx)), 15)
            Console.WriteLine(String.Format("  {0}", BDaddrs(idx)))
        Next idx
        If roster.devcount = 0 Then die(BLEPErr.Fatal, "No devices found")
        ' The last device in the roster is the one connected to.
        Dim slaveidx As Integer = roster.devcount - 1
        result = BLEP_Connect(conn_id, sess_id, DeviceIDs(slaveidx), TIMEOUT_TX, TIMEOUT_RX)
        If result <> BLEPErr.OK Then die(result)
        Dim bdaddr As String = BDaddrs(slaveidx)
        Console.WriteLine("Slave connection established on {0}.", bdaddr)

        result = BLEP_SessOpen(SessID, conn_id)
        If result <> BLEPErr.OK Then die(result)
        Console.WriteLine("Session opened on connection.")

        AT_command = "ATSN?" & ATEOS
        ' The Master-scope AT command is expected to finish inside this call. No wait follows, and
        ' the next line demands NoXact at once.
        result = BLEP_ExecATCmd(SessID, AT_command, BLEPATCmdScope.Master, AT_DoneCallback)
        If result <> BLEPErr.OK Then die(result)
        result = BLEP_SessXactActive(SessID)
        If result <> BLEPErr.NoXact Then die(result)
        ' A good reply has the form "OK,<name>". Mid from position 4 skips "OK,".
        If Left(AT_response, 3) <> "OK," Then die(BLEPErr.Fatal, String.Format("Unexpected AT response={0}", AT_response))
        Console.WriteLine("Peer Name: {0}", Mid(AT_response, 4))

' ATPAIR is a slave ckt AT that blocks its own response;  therefore
' it is suitably tested here as a dummy or staging ploy required to
' test the master ckt, but blocks no response received from the slave
' ckt (it is itself the response). ATFOO represents an unrecognized AT
' command sent to the slave ("ERROR" response blocked by ATPAIR):
        If TEST_AT_COMMANDS Then
            Console.WriteLine("----- Testing other AT commands:")
            AT_command = "AT_PAIR," & bdaddr & ATEOS
            result = BLEP_ExecATCmd(SessID, AT_command, BLEPATCmdScope.Slave, _
                AT_DoneCallback)
            ' Slave-scope commands complete asynchronously, so Pending is the only accepted
            ' return.
            If result <> BLEPErr.Pending Then die(result)
            WaitForResponse()
            If AT_response <> "OK" Then die(BLEPErr.Fatal, _
               String.Format("Unexpected AT response={0}", AT_response))
            Console.WriteLine("-----")
            AT_command = "ATFOO" & ATEOS
            ' With no callback, the reply has to be fetched by polling BLEP_GetFrame below.
            result = BLEP_ExecATCmd(SessID, AT_command, BLEPATCmdScope.Slave, NoCallback)
            If result <> BLEPErr.Pending Then die(result)
            Dim framtyp As BLEPFrameType = -1
            Dim buflen As UInt32 = Nothing
            Dim bufptr As IntPtr = NULL
            Dim ATResponse As String
            Do
                result = BLEP_GetFrame(SessID, BLEPFrameDirec.Rx, framtyp, bufptr, _
                    buflen, NoCallback)
                If result = BLEPErr.NoXact Then
                    Exit Do
                ElseIf result <> BLEPErr.OK AndAlso result <> BLEPErr.Pending Then
                    die(result)
                End If
                Threading.Thread.Sleep(10)
            Loop
            Console.WriteLine("AT command '{0}' done:", rstrip(AT_command, ATEOS.Chars(0)))
            If bufptr = NULL OrElse buflen = Nothing Then
                Console.WriteLine("Response: <none>")
                ATResponse = "" 'no response to compare with dest
            Else
                If framtyp <> BLEPFrameType.Resp Then die(BLEPErr.Fatal, _
                    String.Format("Invalid frame type={0}", framtyp))
                ATResponse = rstrip(to_string(bufptr, buflen), ATEOS.Chars(0))
                Console.WriteLine("Response data: '{0}'", ATResponse)
            End If
            If ATResponse <> "ERROR" Then die(BLEPErr.Fatal, _
                String.Format("Unexpected AT response={0}", ATResponse))
        End If

        For paircycle As Integer = 1 To 2
            Console.WriteLine("----- Testing PPS message AreYouThere:")
            Dim buf0(0) As Byte
            buf0(0) = PPSMsgType.AreYouThere  'PPS message tag -- pps_are_you_there,&H91,0 in C
            cmdbuf = buf0
            ' cmdbuf(0) is passed ByRef, so the DLL receives the address of the first element and
            ' reads cmdsize bytes from there.
            result = BLEP_SendCmd(SessID, cmdbuf(0), cmdbuf.Length, PPS_DoneCallback)
            If result <> BLEPErr.OK AndAlso result <> BLEPErr.Pending Then die(result)
            WaitForResponse()
            If PPS_respmsgtype <> PPSMsgType.ACK Then die(BLEPErr.Fatal, _
               String.Format("Expecting ACK response, not 0x{0:X}", PPS_respmsgtype))
        Next paircycle

        Console.WriteLine("----- Testing PPS message WriteEEPROM128:")
        ' Layout, 133 bytes: tag, address LSB, address MSB, 128 data bytes at 3..130, checksum at
        ' 131..132. The checksum covers only the data bytes.
        Dim buf1(132) As Byte
        buf1(0) = PPSMsgType.WriteEEPROM128  'PPS message tag -- pps_write_eeprom,&HB5,0 in C
        buf1(1) = 0 'addr LSB
        buf1(2) = 0 'addr MSB
        ' Data byte k is &HFF - k, running from &HFF down to &H80. The readback check below
        ' expects the same pattern.
        For bytoffs As Integer = 0 To 127
            buf1(3 + bytoffs) = &HFF - bytoffs
        Next bytoffs
        Dim checksum() As Byte = checksum2(buf1, 3, &H80)
        buf1(131) = checksum(0)
        buf1(132) = checksum(1)
        cmdbuf = buf1
        result = BLEP_SendCmd(SessID, cmdbuf(0), cmdbuf.Length, PPS_DoneCallback)
        If result <> BLEPErr.OK AndAlso result <> BLEPErr.Pending Then die(result)
        WaitForResponse()
        If PPS_respmsgtype <> PPSMsgType.ACK Then die(BLEPErr.Fatal, _
           String.Format("Expecting ACK response, not 0x{0:X}", PPS_respmsgtype))

        Console.WriteLine("----- Testing PPS message ReadEEPROM128:")
        Dim buf2(2) As Byte
        buf2(0) = PPSMsgType.ReadEEPROM128  'PPS message tag -- pps_read_eeprom,&HB4,0 in C
        buf2(1) = 0 'addr LSB
        buf2(2) = 0 'addr MSB
        cmdbuf = buf2
        result = BLEP_SendCmd(SessID, cmdbuf(0), cmdbuf.Length, PPS_DoneCallback)
        If result <> BLEPErr.OK AndAlso result <> BLEPErr.Pending Then die(result)
        WaitForResponse()
        If PPS_respmsgtype <> PPSMsgType.ACK Then die(BLEPErr.Fatal, _
           String.Format("Expecting ACK response, not 0x{0:X}", PPS_respmsgtype))
        For bytoffs As Integer = 0 To 127
            ' The reply must carry at least 129 bytes (tag plus 128 data). A shorter reply makes
            ' this index fail.
            If PPS_response(bytoffs + 1) <> &HFF - bytoffs Then die(BLEPErr.Fatal, _
               String.Format("Invalid data returned @ offset {0} -- expected 0x{1:X}, received 0x{2:X}", _
               bytoffs, &HFF - bytoffs, PPS_response(bytoffs + 1)))
        Next bytoffs
        Console.WriteLine("128-byte EEPROM data content verified to be correct.")

        Console.WriteLine("----- Testing PPS message (unrecognized):")
        ' Two bytes go out: tag &HFF, then a zero byte. The device must answer NACK.
        Dim buf3(1) As Byte
        buf3(0) = &HFF  'PPS message tag
        cmdbuf = buf3
        result = BLEP_SendCmd(SessID, cmdbuf(0), cmdbuf.Length, PPS_DoneCallback)
        If result <> BLEPErr.OK AndAlso result <> BLEPErr.Pending Then die(result)
        WaitForResponse()
        If PPS_respmsgtype <> PPSMsgType.NACK Then die(BLEPErr.Fatal, _
           String.Format("Expecting NACK response, not 0x{0:X}", PPS_respmsgtype))

        Console.WriteLine("----- Testing repeated PPS message sequence AreYouReady/WriteEEPROM256/ReadEEPROM256:")
        Dim Count As Integer = Nothing
        ' One 301-byte buffer serves all three messages. The explicit sizes of 1, 261 and 3 keep
        ' stale bytes from earlier messages from being sent.
        Dim buf4(300) As Byte
        ' This loop has no exit condition. A run ends only through die, after a 5-second pause per
        ' cycle otherwise.
        Do
            Count += 1
            Console.WriteLine("--- Sequence {0}:", Count)
            buf4(0) = PPSMsgType.AreYouThere  'PPS message tag -- pps_are_you_there,&H91,0 in C
            cmdbuf = buf4
            result = BLEP_SendCmd(SessID, cmdbuf(0), 1, PPS_DoneCallback)
            If result <> BLEPErr.OK AndAlso result <> BLEPErr.Pending Then die(result)
            WaitForResponse()
            If PPS_respmsgtype <> PPSMsgType.ACK Then die(BLEPErr.Fatal, _
               String.Format("Expecting ACK response, not 0x{0:X}", PPS_respmsgtype))

            buf4(0) = PPSMsgType.WriteEEPROM256  'PPS message tag -- pps_write_eeprom,&HB9,0 in C
            buf4(1) = 0 'addr LSB
            buf4(2) = 0 'addr MSB
            For bytoffs As Integer = 0 To &HFF
                buf4(3 + bytoffs) = &HFF - bytoffs
            Next bytoffs
            checksum = checksum2(buf4, 3, &H100)
            buf4(259) = checksum(0)
            buf4(260) = checksum(1)
            cmdbuf = buf4
            ' 261 = 3 header bytes + 256 data bytes + 2 checksum bytes at 259..260.
            result = BLEP_SendCmd(SessID, cmdbuf(0), 261, PPS_DoneCallback)
            If result <> BLEPErr.OK AndAlso result <> BLEPErr.Pending Then die(result)
            WaitForResponse()
            If PPS_respmsgtype <> PPSMsgType.ACK Then die(BLEPErr.Fatal, _
               String.Format("Expecting ACK response, not 0x{0:X}", PPS_respmsgtype))

            buf4(0) = PPSMsgType.ReadEEPROM256  'PPS message tag -- pps_read_eeprom,&HB8,0 in C
            buf4(1) = 0 'addr LSB
            buf4(2) = 0 'addr MSB
            cmdbuf = buf4
            result = BLEP_SendCmd(SessID, cmdbuf(0), 3, PPS_DoneCallback)
            If result <> BLEPErr.OK AndAlso result <> BLEPErr.Pending Then die(result)
            WaitForResponse()
            If PPS_respmsgtype <> PPSMsgType.ACK Then die(BLEPErr.Fatal, _
               String.Format("Expecting ACK response, not 0x{0:X}", PPS_respmsgtype))
            For bytoffs As Integer = 0 To &HFF
                ' The reply must carry at least 257 bytes (tag plus 256 data).
                If PPS_response(bytoffs + 1) <> &HFF - bytoffs Then die(BLEPErr.Fatal, _
                   String.Format("Invalid data returned @ offset {0} -- expected 0x{1:X}, received 0x{2:X}", _
                   bytoffs, &HFF - bytoffs, PPS_response(bytoffs + 1)))
            Next bytoffs
            Console.WriteLine("256-byte EEPROM data content verified to be correct.")
            Console.WriteLine("Sequence {0} completed OK -- waiting for next test cycle...", Count)
            Threading.Thread.Sleep(1000 * 5)
        Loop
        BLEP_SessClose(SessID)
        Console.WriteLine("Test SUCCESSFUL.")
    End Sub

    Public Sub Main()
        Test()
    End Sub

End Module
