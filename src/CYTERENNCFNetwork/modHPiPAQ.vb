''' <summary>
''' Detects once whether the ipaqutil.dll library can be loaded and, when it can, reads or sets the
''' wireless LAN radio state through its functions. IsHPiPAQ caches its probe in two module fields,
''' and the WLAN wrappers call it first so the library functions are never called when it is absent.
''' </summary>
Public Module modHPiPAQ

    Private m_bIsHPiPAQ As Boolean = False
    Private m_bIsCheckHPiPAQ As Boolean = False

    ''' <summary>
    ''' Loads the library and frees it at once, keeping only whether the load worked. The checked
    ''' flag is set only when the probe finishes without an exception, so a probe that throws is
    ''' retried on the next call.
    ''' </summary>
    Public Function IsHPiPAQ() As Boolean
        Dim hLibModule As Integer
        If m_bIsCheckHPiPAQ = False Then
            m_bIsHPiPAQ = False
            Try
                hLibModule = LoadLibrary("ipaqutil.dll")
                If hLibModule <> 0 Then
                    FreeLibrary(hLibModule)
                    m_bIsHPiPAQ = True
                End If
                m_bIsCheckHPiPAQ = True
            Catch ex As Exception
            End Try
        End If
        Return m_bIsHPiPAQ
    End Function

    Public Enum iPAQPowerState
        PowerOff = 0
        PowerOn
    End Enum
    Private Declare Function iPAQSetWLANRadio Lib "ipaqutil.dll" (ByRef iStatus As iPAQPowerState) As Boolean
    Private Declare Function iPAQGetWLANRadioStatus Lib "ipaqutil.dll" (ByRef iStatus As iPAQPowerState) As Boolean

    ''' <summary>
    ''' Returns False without calling the library when it is absent; otherwise returns the library's
    ''' result, with iStatus filled in by the library.
    ''' </summary>
    Public Function GetWLANPowerState(ByRef iStatus As iPAQPowerState) As Boolean
        Dim bRet As Boolean
        If IsHPiPAQ() Then
            bRet = iPAQGetWLANRadioStatus(iStatus)
        End If
        Return bRet
    End Function
    ''' <summary>
    ''' Like GetWLANPowerState, returns False without calling the library when it is absent.
    ''' </summary>
    Public Function SetWLANPowerState(ByRef iStatus As iPAQPowerState) As Boolean
        Dim bRet As Boolean
        If IsHPiPAQ() Then
            bRet = iPAQSetWLANRadio(iStatus)
        End If
        Return bRet
    End Function
    Private Declare Function iPAQSetBlueToothRadio Lib "ipaqutil.dll" (ByRef iStatus As iPAQPowerState) As Boolean
    Private Declare Function iPAQGetBlueToothRadioStatus Lib "ipaqutil.dll" (ByRef iStatus As iPAQPowerState) As Boolean

    Private Declare Function LoadLibrary Lib "coredll.dll" Alias "LoadLibraryW" ( _
                                          ByVal lpLibFileName As String _
                                          ) As Integer
    Private Declare Function FreeLibrary Lib "coredll.dll" ( _
                                          ByVal hLibModule As Integer _
                                          ) As Boolean
End Module
