Namespace PlusOBDCom
    ''' <summary>
    ''' Column names of the settings and language-strings tables, and the keys of the Hashtables
    ''' that SetLanguageString and SetSerial read.
    ''' </summary>
    Public Module TableKeys
        ''' <summary>
        ''' The two columns of a settings table: the setting's id and its value.
        ''' </summary>
        Public Const STR_SETTINGS As String = "Settings"
        Public Const STR_VALUE As String = "Value"
        ''' <summary>
        ''' The first three are also the columns of a language-strings table.
        ''' </summary>
        Public Const STR_LANGUAGE As String = "Language"
        Public Const STR_BUTTON_ID As String = "ButtonId"
        Public Const STR_BUTTON_STRING As String = "ButtonString"
        Public Const STR_BUTTON_STRING_LENGTH As String = "ButtonStringLength"
        Public Const STR_BOARD_SERIAL_NUM As String = "BoardSerialNum"
    End Module
End Namespace
