Namespace PlusOBDCom
    ''' <summary>
    ''' Each member's number is the code used with the analyser, so reordering or renumbering
    ''' members changes what is sent or matched.
    ''' </summary>
    Public Enum O400SettingType
        S_NOX_OPTION = 0
        S_DAILY_CHECK_ON = 1            ' Daily check Skip option
        S_SHOW_PEF_IN_P5 = 2            ' PEF option used
        S_VEHICLE_DATA_ON_PRINTOUT = 3  ' print vehicle the data (manufacture,model,year mileage)
        S_P5_PUMP_OFF = 4               ' pump ON off options
        S_AUTO_PAUSE_TIMER = 5          ' pause timer value
        S_SETTINGS_LOCK = 6             ' if not lock then no command from PC allowed 
        S_LAMBDA = 7                    ' lambda value 
        S_O2_WARNING_LEVEL = 8          ' O2 warning level value
        S_O2_ERROR_LEVEL = 9            ' O2 error level value
        S_SETTINGS_COUNTERS = 10        ' serial number, last used PEF and others
        S_STD_GAS = 11
        S_LPG_GAS = 12
        S_CNG_GAS = 13
        S_ACTIVE_GASES = 14             ' Active gases (used gases shown as results)
        S_LAMBDA_AS_AFR = 15            ' Lambda as AFR   
        S_LEAK_HC_CHECK_BEHAVIOUR = 16  ' Check for HC leaking 
        S_CALIB_LOCK = 17               ' Cailbration lock 0 -> not locked; 1 -> locked
        S_CALIB_LOCK_CODE = 18          ' Calibration lock PIN
        S_APPROVAL_SETTINGS = 19        ' which approval is enabled
        S_PRINTOUTS = 20                ' specify if results will be printed automatic
        S_ACC_TEST = 21                 ' Is Acceleration Test enabled
        S_ACC_TEST_SEQUENCE = 22        ' Acceleration sequence
        S_VACUUM_LEVEL = 23             ' O2 min vacuum level
        S_INDIA = 24
        S_KOREA = 25
        S_CALIBRATION_DAYS = 26
        S_PRINT_COCORR = 27
        ''' <summary>
        ''' Codes jump from 27 to &amp;HEE; these high values are kept apart from ordinary settings,
        ''' so new settings continue after 27.
        ''' </summary>
        S_SETTINGS_FILE = &HEE  ' if exspand setting on next phase
        S_NO_MORE_SETTINGS = &HEF
        S_LOCK = &HFD
        S_UNLOCK = &HFE
    End Enum

    ''' <summary>
    ''' PauseModeOn is 0 here but 1 in O400GasPauseMode, so convert between them by name, not by
    ''' number.
    ''' </summary>
    Public Enum O400SmokePauseMode As Integer
        PauseModeOn = 0
        PauseModeOff = 1
    End Enum

    Public Enum O400GasPauseMode As Integer
        PauseModeOn = 1
        PauseModeOff = 0
    End Enum

    Public Enum O400TestDataTypes As Integer
        DS_STANDARD_GAS = &H1
        DS_HI_LO = &H2
        DS_STANDARD_SMOKE = &H3
        DS_ACCELERATION = &H4
    End Enum


    Public Enum O400TestDataValidity As Integer
        DS_V_OK = &H0                   ' OK
        DS_V_NO_TEST_DATA = &H1         ' At least one parameter identifier is invalid
        DS_V_CRC_FAIL = &HFA ' O400 wrong CRC		
    End Enum


    Public Enum O400CalibrationTypes As Integer
        GAS = &H2
        NOX = &HD
    End Enum


    ''' <summary>
    ''' No explicit values, so NOT_FINISHED is 0 and is what an unassigned variable of this type
    ''' holds.
    ''' </summary>
    Public Enum O400EnumResponse
        NOT_FINISHED
        GOOD
        BAD
    End Enum

End Namespace
