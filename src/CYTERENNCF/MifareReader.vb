' Drives MIFARE cards through an inherited GNetPlus reader link. Each public method builds a small
' byte payload, sends it with Query under a fixed command code and, where a reply is expected,
' reads it back with GetReplyValue. A typical sequence is: request (card type), anticollision
' (serial number), select, authenticate a sector, then block read, write or value operations.
' Private fields cache the selected serial, the last authenticated sector, key type and key, and
' whether a write has happened. The Ex methods use that cache to skip repeated authentication, and
' mfAuthenticate uses it to decide when to re-select the card. Request, halt, auto mode and failed
' commands clear parts of the cache.
Imports System.Runtime.InteropServices

Public Class MifareReader
    Inherits GNetPlus

    ''' <summary>
    ''' Codes stored by mfRequest and mfRequestAll after SwapValue; MIFARE_None (0) marks no card or
    ''' a cleared state, and any unlisted code is reported as "Unknow" by mfCurrentClassStr.
    ''' </summary>
    Public Enum iCardTypeConstants As Integer
        MIFARE_None = 0
        MIFARE_UltraLight = &H4400   ' MIFARE Ultralight Card
        MIFARE_1K = &H400&          ' MIFARE Classic card (1k)
        MIFARE_4K = &H200&            ' MIFARE Classic (4k) card
        MIFARE_DESFire = &H4403&    ' MIFARE DESFire Card
        MIFARE_ProX = &H407
    End Enum

    Public Enum iReaderEventConstants As Integer
        READER_CARD_PRESENT = &H49  ' 塞入卡片
        READER_CARD_REMOVE = &H52   ' 退出卡片  
        READER_KEY_PRESS = &H4B     ' Reader Key Press
        READER_ON_IRQ = &H51        ' Card 進場或離場
    End Enum

    Public Enum bKeyTypeConstants As Byte
        KEY_A = &H60        ' (&h60)
        KEY_B = &H61        ' (&h61)
    End Enum

    Public Enum bMifareOptConstants As Byte
        MIFARE_OPT_INC = &HC1
        MIFARE_OPT_DEC = &HC0
    End Enum

    Public Event OnReaderEvent(ByVal iReaderEvent As iReaderEventConstants)
    Public Event OnGNetPlus(ByVal iEvent As Integer)

    ''' <summary>
    ''' Splits base-class notifications: the four reader event codes are re-raised as OnReaderEvent,
    ''' and every other code is passed on unchanged through this class's own OnGNetPlus event.
    ''' </summary>
    Private Sub MifareReader_OnGNetPlus(ByVal iEvent As Integer) Handles MyBase.OnGNetPlus
        Select Case (CType(iEvent, iReaderEventConstants))
            Case iReaderEventConstants.READER_CARD_PRESENT, iReaderEventConstants.READER_KEY_PRESS, iReaderEventConstants.READER_ON_IRQ, iReaderEventConstants.READER_CARD_REMOVE
                RaiseEvent OnReaderEvent(iEvent)
            Case Else
                RaiseEvent OnGNetPlus(iEvent)
        End Select
    End Sub

    Private m_iMFCurrentClass As iCardTypeConstants
    Private m_iFirstCardSN As Integer
    ''' <summary>
    ''' Set by every write-type command; it makes a direct mfAuthenticate call with unchanged
    ''' parameters still re-select and re-authenticate, instead of trusting the cached
    ''' authentication.
    ''' </summary>
    Private m_bIsWriteCard As Boolean = False
    ''' <summary>
    ''' True only after a successful authenticate query; cleared by request, select, halt, auto mode
    ''' and most failed commands, which forces the Ex methods to authenticate again.
    ''' </summary>
    Private m_bAuthenticate As Boolean = False

    ''' <summary>
    ''' Resets the class, the cached sector and the authentication flag before querying, so a failed
    ''' query returns MIFARE_None (0) rather than a stale type. The stored serial of a selected card
    ''' is kept.
    ''' </summary>
    Public Function mfRequest() As Int16
        Dim iResult As Int16

        m_iMFCurrentClass = iCardTypeConstants.MIFARE_None
        m_bSelSector = &HFFS
        m_bAuthenticate = False

        If Query(&H20) Then
            GetReplyValue(iResult)
            iResult = SwapValue(iResult)
            m_iMFCurrentClass = iResult
        End If

        Return m_iMFCurrentClass
    End Function

    ''' <summary>
    ''' Index 0 records the first serial seen; for later indices, getting that same serial again
    ''' returns 0, which is how mfSelectCardEx knows to stop scanning. If no card answers the
    ''' request, 0 is returned.
    ''' </summary>
    Public Function mfRequestEx(ByVal Index As Integer) As Integer
        Dim iSN As Integer

        If 0 <> mfRequest() Then
            iSN = mfAnticollision()
            If (0 = Index) Then
                m_iFirstCardSN = iSN
            Else
                If (m_iFirstCardSN = iSN) Then
                    iSN = 0
                End If
            End If
        End If

        Return iSN
    End Function

    Public ReadOnly Property mfCurrentClass() As iCardTypeConstants
        Get
            Return m_iMFCurrentClass
        End Get
    End Property

    Public ReadOnly Property mfCurrentClassStr() As String
        Get
            Select Case (m_iMFCurrentClass)
                Case iCardTypeConstants.MIFARE_UltraLight
                    mfCurrentClassStr = "MIFARE ultralight"
                Case iCardTypeConstants.MIFARE_1K
                    mfCurrentClassStr = "MIFARE 1K"
                Case iCardTypeConstants.MIFARE_4K
                    mfCurrentClassStr = "MIFARE 4K"
                Case iCardTypeConstants.MIFARE_DESFire
                    mfCurrentClassStr = "MIFARE DESFire"
                Case iCardTypeConstants.MIFARE_ProX
                    mfCurrentClassStr = "MIFARE ProX"
                Case Else
                    mfCurrentClassStr = "Unknow"
            End Select
        End Get
    End Property

    Public Function mfAnticollision() As Integer
        Dim iResult As Integer

        If Query(&H21) Then
            GetReplyValue(iResult)
            iResult = SwapValue(iResult)
        End If

        Return iResult
    End Function

    Public Function mfAnticollision2() As Integer
        Dim iResult As Integer

        If Query(&H2C) Then
            GetReplyValue(iResult)
            iResult = SwapValue(iResult)
        End If

        Return iResult
    End Function

    ''' <summary>
    ''' The cached serial is cleared first and set only when the select query succeeds, so a failed
    ''' select leaves no card for mfAuthenticate to re-select. The return value is the raw reply,
    ''' and 0 counts as failure to mfAuthenticate.
    ''' </summary>
    Public Function mfSelectCard(ByVal iSerialNumber As Integer) As Int16
        Dim iResult As Int16

        m_iSelCardSN = 0
        m_bSelSector = &HFFS
        m_bAuthenticate = False

        If Query(CByte(&H22), Me.SwapValue(iSerialNumber)) Then
            m_iSelCardSN = iSerialNumber
            GetReplyValue(iResult)
        End If

        Return iResult
    End Function

    ''' <summary>
    ''' Scans with rising indices until the wanted serial appears or mfRequestEx yields 0. Example:
    ''' cards A and B in the field, target B: index 0 gives A (stored as first), index 1 gives B,
    ''' and B is selected. If the target is absent, the loop ends on 0 and the method returns 0
    ''' without a select.
    ''' </summary>
    Public Function mfSelectCardEx(ByVal iSerialNumber As Integer) As Int16
        Dim iIndex As Integer
        Dim iSN As Integer
        Dim iResult As Int16

        iIndex = 0
        Do
            iSN = mfRequestEx(iIndex)
            If (iSN = iSerialNumber) Then
                iResult = mfSelectCard(iSerialNumber)
                Exit Do
            End If
            iIndex = iIndex + 1
        Loop While (0 <> iSN)

        Return iResult
    End Function

    ''' <summary>
    ''' Selection cache compared by mfAuthenticate, mfReadEx and mfWriteEx; &amp;HFF in m_bSelSector
    ''' means no sector is currently authenticated.
    ''' </summary>
    Private m_iSelCardSN As Integer = 0
    Private m_bSelSector As Byte = &HFFS
    Private m_bSelKeyType As bKeyTypeConstants = bKeyTypeConstants.KEY_A
    Private m_szSelKey As String

    ''' <summary>
    ''' Re-authenticates without re-selecting only when the previous authentication is still valid,
    ''' no write happened since, and sector, key type and key match. In every other case a
    ''' previously selected card is re-selected first, and a failed re-select returns False without
    ''' any query.
    ''' </summary>
    Public Function mfAuthenticate(ByVal bSector As Byte, ByVal bKeyType As bKeyTypeConstants, Optional ByVal szKey As String = "") As Boolean
        Dim bInBuf() As Byte
        Dim bResult As Boolean
        Dim bCmdMode As Boolean
        Dim iLen As Integer
        Dim i, j As Integer

        iLen = 0
        bResult = True

        If m_bAuthenticate Then
            'last state is authenticated       	
            If m_bIsWriteCard = False AndAlso m_bSelSector = bSector AndAlso m_bSelKeyType = bKeyType AndAlso m_szSelKey = szKey Then
                bCmdMode = False
            Else
                bCmdMode = True
            End If
        Else
            bCmdMode = True
        End If

        If bCmdMode And Not (m_iSelCardSN = 0) AndAlso Me.mfSelectCardEx(m_iSelCardSN) = 0 Then
            bResult = False
        End If

        ' The cache is cleared before the query so a failure leaves nothing marked as
        ' authenticated.
        m_bAuthenticate = False
        m_bIsWriteCard = False
        m_bSelSector = &HFFS

        ' Spaces are removed, so "A0 A1 A2 A3 A4 A5" and "A0A1A2A3A4A5" both give 12 characters. A
        ' Nothing key leaves the length at 0.
        If Not (szKey Is Nothing) Then
            szKey = Replace(szKey, " ", "") + ""
            iLen = szKey.Length
        End If

        If bResult Then
            bResult = False
            ' A 12-digit key is packed as six bytes after key type and sector and sent with
            ' command &H2E. Any other length, including empty, sends only key type and sector with
            ' &H23. A pair that is not valid hex becomes 0, e.g. "ZZ" gives byte 00.
            If iLen = 12 Then
                ReDim bInBuf(7)
                bInBuf(0) = bKeyType
                bInBuf(1) = bSector
                j = 2
                For i = 0 To iLen - 1 Step 2
                    Try
                        bInBuf(j) = CByte("&H" + szKey.Substring(i, 2))
                    Catch ex As Exception
                        bInBuf(j) = 0
                    End Try
                    j = j + 1
                Next
                bResult = Query(&H2E, bInBuf)
            Else
                ReDim bInBuf(1)
                bInBuf(0) = bKeyType
                bInBuf(1) = bSector
                bResult = Query(&H23, bInBuf)
            End If

            ' Only a successful query fills the cache that mfReadEx and mfWriteEx compare against.
            If bResult Then
                m_bSelSector = bSector
                m_bSelKeyType = bKeyType
                m_szSelKey = szKey
            Else
                m_bSelSector = &HFFS
                m_bSelKeyType = bKeyTypeConstants.KEY_A
                m_szSelKey = ""
            End If
            m_bAuthenticate = bResult
        End If

        Return (bResult)

    End Function

    ''' <summary>
    ''' Clears the authentication flag and the card class but not the stored serial, so a later
    ''' authenticate still tries to re-select that card.
    ''' </summary>
    Public Function mfHalt() As Boolean
        m_bAuthenticate = False
        m_iMFCurrentClass = iCardTypeConstants.MIFARE_None
        Return Query(&H2A)
    End Function

    Public Function mfAutoMode() As Boolean
        m_bAuthenticate = False
        m_iMFCurrentClass = iCardTypeConstants.MIFARE_None
        Return Query(&H3F)
    End Function

    ''' <summary>
    ''' CByte(True) is 255 and CByte(False) is 0, so the enable flag travels as &amp;HFF or
    ''' &amp;H00.
    ''' </summary>
    Public Function mfAutoMode(ByVal bEnabled As Boolean) As Boolean
        m_bAuthenticate = False
        m_iMFCurrentClass = iCardTypeConstants.MIFARE_None
        Return Query(&H3F, CByte(bEnabled))
    End Function

    ''' <summary>
    ''' A failed read leaves the authentication flag unchanged, unlike the write-type commands.
    ''' iSize and iStart are passed straight to GetReplyValue.
    ''' </summary>
    Public Function mfRead(ByVal bBlock As Byte, ByRef bBuffer() As Byte, Optional ByVal iSize As Integer = -1, Optional ByVal iStart As Integer = 0) As Boolean
        Dim bResult As Boolean = False

        bResult = Query(&H24, bBlock)

        If bResult Then
            bResult = GetReplyValue(bBuffer, iSize, iStart)
        End If

        Return bResult
    End Function

    Public Function mfReadEx(ByVal bSector As Byte, ByVal bKeyType As bKeyTypeConstants, ByVal szKey As String, ByVal bBlock As Byte, ByRef bBuffer() As Byte, Optional ByVal iSize As Integer = -1, Optional ByVal iStart As Integer = 0) As Boolean
        Dim bResult As Boolean = True

        ' Authenticate only when sector, key type or key differ from the last successful
        ' authentication, or when that authentication has been cleared (halt, auto mode or a
        ' failed command). An m_bSelSector of &HFF, set by request, select and failed
        ' authentication, forces it.
        If (Not m_bAuthenticate) OrElse _
            (m_bSelSector <> bSector) OrElse _
            (m_bSelKeyType <> bKeyType) OrElse _
            (m_szSelKey <> szKey) Then
            bResult = mfAuthenticate(bSector, bKeyType, szKey)
        End If

        If bResult Then
            bResult = mfRead(bBlock, bBuffer, iSize, iStart)
        End If

        Return bResult

    End Function

    ''' <summary>
    ''' Passes an empty key, which sends the short &amp;H23 authenticate form whenever
    ''' authentication is needed.
    ''' </summary>
    Public Function mfReadEx(ByVal bSector As Byte, ByVal bKeyType As bKeyTypeConstants, ByVal bBlock As Byte, ByRef bBuffer() As Byte, Optional ByVal iSize As Integer = -1, Optional ByVal iStart As Integer = 0) As Boolean
        Return mfReadEx(bSector, bKeyType, "", bBlock, bBuffer, iSize, iStart)
    End Function

    ''' <summary>
    ''' Sends 17 bytes: the block number, then 16 data bytes. Bytes beyond the copied length are
    ''' zero. With no buffer, 16 zero bytes are written.
    ''' </summary>
    Public Function mfWrite(ByVal bBlock As Byte, Optional ByVal bBuffer() As Byte = Nothing, Optional ByVal iSize As Integer = -1, Optional ByVal iStart As Integer = 0) As Boolean
        Dim bResult As Boolean
        Dim bInBuf(16) As Byte
        Dim iBufLen As Integer

        bInBuf(0) = bBlock

        If bBuffer Is Nothing Then
            iBufLen = 16
        Else
            iBufLen = bBuffer.Length
            ' iSize of -1 means the whole buffer. Example: a 4-byte iSize on a 20-byte buffer
            ' copies 4 bytes and zero-fills 12. Without iSize, 20 bytes are capped to 16.
            ' Array.Copy throws if iStart plus the length runs past the buffer.
            If (iBufLen > iSize) And (iSize <> -1) Then
                iBufLen = iSize
            End If
            If (iBufLen > 0) Then
                If (iBufLen > 16) Then
                    iBufLen = 16
                End If
                Array.Copy(bBuffer, iStart, bInBuf, 1, iBufLen)
            End If
        End If

        bInBuf(0) = bBlock
        bResult = Query(&H25, bInBuf)

        If bResult = False Then
            m_bAuthenticate = False
        End If
        ' Set even on failure, so the next direct authentication is not skipped.
        Me.m_bIsWriteCard = True

        Return bResult

    End Function

    Public Function mfWriteEx(ByVal bSector As Byte, ByVal bKeyType As bKeyTypeConstants, ByVal szKey As String, ByVal bBlock As Byte, Optional ByVal bBuffer() As Byte = Nothing, Optional ByVal iSize As Integer = -1, Optional ByVal iStart As Integer = 0) As Boolean
        Dim bResult As Boolean = True

        ' Same reuse test as mfReadEx. The flag at the end is set whether or not authentication or
        ' the write succeeded.
        If (Not m_bAuthenticate) OrElse _
            (m_bSelSector <> bSector) OrElse _
            (m_bSelKeyType <> bKeyType) OrElse _
            (m_szSelKey <> szKey) Then
            bResult = mfAuthenticate(bSector, bKeyType, szKey)
        End If

        If bResult Then
            bResult = mfWrite(bBlock, bBuffer, iSize, iStart)
        End If

        m_bIsWriteCard = True

        Return bResult

    End Function

    Public Function mfWriteEx(ByVal bSector As Byte, ByVal bKeyType As bKeyTypeConstants, ByVal bBlock As Byte, Optional ByVal bBuffer() As Byte = Nothing, Optional ByVal iSize As Integer = -1, Optional ByVal iStart As Integer = 0) As Boolean
        Return mfWriteEx(bSector, bKeyType, "", bBlock, bBuffer, iSize, iStart)
    End Function

    ''' <summary>
    ''' The block number is the only payload. iValue is changed only when the query succeeds.
    ''' </summary>
    Public Function mfGetValue(ByVal bBlock As Byte, ByRef iValue As Integer) As Boolean
        Dim bResult As Boolean = False

        bResult = Query(&H27, bBlock)

        If bResult Then
            bResult = GetReplyValue(iValue)
            iValue = SwapValue(iValue)
        End If

        Return bResult

    End Function

    ''' <summary>
    ''' Packs the value most significant byte first into bytes 1 to 4. Example: &amp;H01020304 gives
    ''' 01 02 03 04, and -1 gives FF FF FF FF because &gt;&gt; on Integer keeps the sign.
    ''' </summary>
    Public Function mfSetValue(ByVal bBlock As Byte, ByVal iValue As Integer) As Boolean
        Dim bInBuf(4) As Byte
        Dim bResult As Boolean
        Dim i As Integer

        bInBuf(0) = bBlock
        For i = 4 To 1 Step -1
            bInBuf(i) = CByte(iValue And &HFF&)
            iValue = iValue >> 8
        Next

        bResult = Query(&H28, bInBuf)
        If bResult = False Then
            m_bAuthenticate = False
        End If
        Me.m_bIsWriteCard = True

        Return bResult

    End Function

    ''' <summary>
    ''' A negative amount flips the operation and uses its magnitude: INC with -5 is sent as DEC
    ''' with 5. Math.Abs throws OverflowException for Integer.MinValue. The amount follows the block
    ''' and the operation code, most significant byte first.
    ''' </summary>
    Public Function mfValueOpt(ByVal bBlock As Byte, ByVal bOpt As bMifareOptConstants, ByVal iValue As Integer) As Boolean
        Dim bInBuf(5) As Byte
        Dim bResult As Boolean
        Dim i As Integer

        If (iValue < 0) Then
            iValue = Math.Abs(iValue)
            If (bOpt = bMifareOptConstants.MIFARE_OPT_INC) Then
                bOpt = bMifareOptConstants.MIFARE_OPT_DEC
            Else
                bOpt = bMifareOptConstants.MIFARE_OPT_INC
            End If
        End If

        bInBuf(0) = bBlock
        bInBuf(1) = bOpt
        For i = 5 To 2 Step -1
            bInBuf(i) = CByte(iValue And &HFF&)
            iValue = iValue >> 8
        Next

        bResult = Query(&H26, bInBuf)
        If bResult = False Then
            m_bAuthenticate = False
        End If
        Me.m_bIsWriteCard = True

        Return bResult

    End Function

    ''' <summary>
    ''' Builds the 16-byte layout: key A in bytes 0-5, the four condition bytes in 6-9, key B in
    ''' 10-15. Both keys must be 12 hex digits after removing spaces, or nothing is sent and False
    ''' is returned.
    ''' </summary>
    Public Function mfAccessCondition(ByVal szKeyA As String, ByVal szKeyB As String, ByVal bCB0 As Byte, ByVal bCB1 As Byte, ByVal bCB2 As Byte, ByVal bCB3 As Byte) As Boolean
        Dim bInBuf(15) As Byte
        Dim bResult As Boolean
        Dim ilenA, ilenB As Integer
        Dim i, j As Integer

        ilenA = 0
        ilenB = 0
        bResult = False

        If Not (szKeyA Is Nothing) Then
            szKeyA = Replace(szKeyA, " ", "") + ""
            ilenA = szKeyA.Length
        End If
        If Not (szKeyB Is Nothing) Then
            szKeyB = Replace(szKeyB, " ", "") + ""
            ilenB = szKeyB.Length
        End If
        If (ilenA = 12) And (ilenB = 12) Then
            j = 0
            For i = 0 To 11 Step 2
                Try
                    bInBuf(j) = CByte("&H" + szKeyA.Substring(i, 2))
                Catch ex As Exception
                    bInBuf(j) = 0
                End Try
                Try
                    bInBuf(j + 10) = CByte("&H" + szKeyB.Substring(i, 2))
                Catch ex As Exception
                    bInBuf(j + 10) = 0
                End Try
                j = j + 1
            Next

            bInBuf(6) = bCB0
            bInBuf(7) = bCB1
            bInBuf(8) = bCB2
            bInBuf(9) = bCB3

            bResult = Query(&H29, bInBuf)
            If bResult = False Then
                m_bAuthenticate = False
            End If
            Me.m_bIsWriteCard = True
        End If

        Return bResult

    End Function

    ''' <summary>
    ''' Same as the six-argument form but with the extra bGPB byte at index 10, which moves key B to
    ''' bytes 11-16 in a 17-byte payload.
    ''' </summary>
    Public Function mfAccessCondition(ByVal szKeyA As String, ByVal szKeyB As String, ByVal bCB0 As Byte, ByVal bCB1 As Byte, ByVal bCB2 As Byte, ByVal bCB3 As Byte, ByVal bGPB As Byte) As Boolean
        Dim bInBuf(16) As Byte
        Dim bResult As Boolean
        Dim ilenA, ilenB As Integer
        Dim i, j As Integer

        ilenA = 0
        ilenB = 0
        bResult = False

        If Not (szKeyA Is Nothing) Then
            szKeyA = Replace(szKeyA, " ", "") + ""
            ilenA = szKeyA.Length
        End If
        If Not (szKeyB Is Nothing) Then
            szKeyB = Replace(szKeyB, " ", "") + ""
            ilenB = szKeyB.Length
        End If
        If (ilenA = 12) And (ilenB = 12) Then
            j = 0
            For i = 0 To 11 Step 2
                Try
                    bInBuf(j) = CByte("&H" + szKeyA.Substring(i, 2))
                Catch ex As Exception
                    bInBuf(j) = 0
                End Try
                Try
                    bInBuf(j + 11) = CByte("&H" + szKeyB.Substring(i, 2))
                Catch ex As Exception
                    bInBuf(j + 11) = 0
                End Try
                j = j + 1
            Next

            bInBuf(6) = bCB0
            bInBuf(7) = bCB1
            bInBuf(8) = bCB2
            bInBuf(9) = bCB3
            bInBuf(10) = bGPB

            bResult = Query(&H29, bInBuf)
            If bResult = False Then
                m_bAuthenticate = False
            End If
            Me.m_bIsWriteCard = True
        End If

        Return bResult

    End Function

    ''' <summary>
    ''' The five outputs are assigned only when both the query and the reply read succeed; otherwise
    ''' they keep the caller's values.
    ''' </summary>
    Public Function mfGetAccessCondition(ByRef bCB0 As Byte, ByRef bCB1 As Byte, ByRef bCB2 As Byte, ByRef bCB3 As Byte, ByRef bGPB As Byte) As Boolean
        Dim bResult As Boolean
        Dim bOut(4) As Byte

        bResult = Query(&H2D)

        If bResult Then
            bResult = GetReplyValue(bOut)
            If bResult Then
                bCB0 = bOut(0)
                bCB1 = bOut(1)
                bCB2 = bOut(2)
                bCB3 = bOut(3)
                bGPB = bOut(4)
            End If
        Else
            m_bAuthenticate = False
        End If

        Return bResult

    End Function

    ''' <summary>
    ''' Uses the same key packing as mfAuthenticate but with command &amp;H2B, and leaves the
    ''' selection cache untouched. A key that is not 12 hex digits returns False without a query.
    ''' </summary>
    Public Function mfSaveKey(ByVal bSector As Byte, ByVal bKeyType As bKeyTypeConstants, ByVal szKey As String) As Boolean
        Dim bInBuf() As Byte
        Dim bResult As Boolean
        Dim iLen As Integer
        Dim i, j As Integer

        iLen = 0
        bResult = False

        If Not (szKey Is Nothing) Then
            szKey = Replace(szKey, " ", "") + ""
            iLen = szKey.Length
        End If

        If iLen = 12 Then
            ReDim bInBuf(7)
            bInBuf(0) = bKeyType
            bInBuf(1) = bSector
            j = 2
            For i = 0 To iLen - 1 Step 2
                Try
                    bInBuf(j) = CByte("&H" + szKey.Substring(i, 2))
                Catch ex As Exception
                    bInBuf(j) = 0
                End Try
                j = j + 1
            Next
            bResult = Query(&H2B, bInBuf)
            If bResult = False Then
                m_bAuthenticate = False
            End If
        End If
        Return (bResult)

    End Function

    Public Function IsValueBlock(ByRef bBlock() As Byte) As Boolean
        Dim iValue As Integer = 0
        Return IsValueBlock(bBlock, iValue)
    End Function

    ''' <summary>
    ''' Checks the value-block layout: bytes 0-3 must equal bytes 8-11 and be the bitwise inverse of
    ''' bytes 4-7, and byte 12 must be the inverse of 13, and 14 of 15. The value is read with byte
    ''' 3 most significant: bytes 10 00 00 00 give 16. On any mismatch iValue is 0.
    ''' </summary>
    Public Function IsValueBlock(ByRef bBlock() As Byte, ByRef iValue As Integer, Optional ByVal iStart As Integer = 0) As Boolean
        Dim bRet As Boolean = False
        Dim idx As Integer
        Dim i As Integer

        iValue = 0

        If bBlock Is Nothing Then
            bRet = False
            Return bRet
        End If
        ' At least iStart + 16 bytes are needed; a shorter array returns False with iValue 0.
        If bBlock.Length <= (iStart + 15) Then
            Return bRet
        End If
        bRet = True
        For i = 3 To 0 Step -1
            idx = iStart + i
            If (bBlock(idx) = Not bBlock(idx + 4)) And (bBlock(idx) = bBlock(idx + 8)) Then
                iValue = iValue << 8
                iValue = iValue Or bBlock(idx)
            Else
                iValue = 0
                bRet = False
                Exit For
            End If
        Next
        If bRet Then
            For i = 12 To 15 Step 2
                idx = iStart + i
                If bBlock(idx) <> Not bBlock(idx + 1) Then
                    iValue = 0
                    bRet = False
                    Exit For
                End If
            Next
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Passes the flag as &amp;HFF for True or &amp;H00 for False.
    ''' </summary>
    Public Function mfRFPower(ByVal bIsOpen As Boolean) As Boolean
        Return Query(&H3E, CByte(bIsOpen))
    End Function

    ''' <summary>
    ''' Same payload as mfValueOpt, including the sign flip, but sent with command &amp;H32.
    ''' </summary>
    Public Function mfValueOptEx(ByVal bBlock As Byte, ByVal bOpt As bMifareOptConstants, ByVal iValue As Integer) As Boolean
        Dim bInBuf(5) As Byte
        Dim bResult As Boolean
        Dim i As Integer

        If (iValue < 0) Then
            iValue = Math.Abs(iValue)
            If (bOpt = bMifareOptConstants.MIFARE_OPT_INC) Then
                bOpt = bMifareOptConstants.MIFARE_OPT_DEC
            Else
                bOpt = bMifareOptConstants.MIFARE_OPT_INC
            End If
        End If

        bInBuf(0) = bBlock
        bInBuf(1) = bOpt
        For i = 5 To 2 Step -1
            bInBuf(i) = CByte(iValue And &HFF&)
            iValue = iValue >> 8
        Next

        'MIFARE_PROX Command
        bResult = Query(&H32, bInBuf)
        If bResult = False Then
            m_bAuthenticate = False
        End If
        Me.m_bIsWriteCard = True

        Return bResult
    End Function

    ''' <summary>
    ''' Unlike the other value commands, this leaves the authentication and write flags unchanged on
    ''' failure.
    ''' </summary>
    Public Function mfRestore(ByVal bBlock As Byte) As Boolean
        Return Query(&H34, bBlock)
    End Function

    Public Function mfTransfer(ByVal bBlock As Byte) As Boolean
        Dim bResult As Boolean
        'MIFARE_PROX Command
        bResult = Query(&H33, bBlock)
        If bResult = False Then
            m_bAuthenticate = False
        End If
        Me.m_bIsWriteCard = True
        Return bResult
    End Function

    ''' <summary>
    ''' Sends the identifier as high byte then low byte; &amp;H1234 gives 12 34. A one-byte reply is
    ''' read as a byte, and any other size is read as an Integer without SwapValue. -1 means the
    ''' query failed.
    ''' </summary>
    Public Function mfGetSector(ByVal iAID As Integer) As Integer
        Dim iResult As Integer = -1
        Dim bInOut(1) As Byte
        Dim iLen As Integer
        bInOut(0) = (iAID And &HFF00) >> 8
        bInOut(1) = (iAID And &HFF)
        If Query(&H3D, bInOut) Then
            iLen = GetReplyValueSize()
            If (iLen = 1) Then
                GetReplyValue(bInOut(0))
                iResult = bInOut(0)
            Else
                GetReplyValue(iResult)
            End If
        End If
        Return iResult
    End Function

    ''' <summary>
    ''' Identical to mfRequest except that it sends command &amp;H2F.
    ''' </summary>
    Public Function mfRequestAll() As Int16
        Dim iResult As Int16

        m_iMFCurrentClass = iCardTypeConstants.MIFARE_None
        m_bSelSector = &HFFS
        m_bAuthenticate = False

        If Query(&H2F) Then
            GetReplyValue(iResult)
            iResult = SwapValue(iResult)
            m_iMFCurrentClass = iResult
        End If

        Return m_iMFCurrentClass
    End Function

    ''' <summary>
    ''' Shares m_iFirstCardSN with mfRequestEx, so mixing the two scans in one pass compares against
    ''' whichever recorded the first serial last.
    ''' </summary>
    Public Function mfRequestAllEx(ByVal Index As Integer) As Integer
        Dim iSN As Integer

        If 0 <> mfRequestAll() Then
            iSN = mfAnticollision()
            If (0 = Index) Then
                m_iFirstCardSN = iSN
            Else
                If (m_iFirstCardSN = iSN) Then
                    iSN = 0
                End If
            End If
        End If

        Return iSN
    End Function

End Class
