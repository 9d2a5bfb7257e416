' STAND-IN for the ERP client's UI API (SAPbouiCOM): the enumerations whose values the code names.
' The numbers are the stand-in's own; a form definition (.srf) may give an item or data source type
' by name (type="it_EDIT") or by these numbers.

Namespace SAPbouiCOM

    ''' <summary>
    ''' This stub names ten event types. The real enumeration has many more, such as key-down, focus
    ''' and double-click events.
    ''' </summary>
    Public Enum BoEventTypes
        et_ALL_EVENTS = 0
        et_ITEM_PRESSED = 1
        et_CLICK = 2
        et_VALIDATE = 3
        et_COMBO_SELECT = 4
        et_FORM_LOAD = 5
        et_FORM_CLOSE = 6
        et_FORM_UNLOAD = 7
        et_FORM_DATA_LOAD = 8
        et_PICKER_CLICKED = 9
    End Enum

    Public Enum BoFormItemTypes
        it_STATIC = 1
        it_EDIT = 2
        it_BUTTON = 3
        it_CHECK_BOX = 4
        it_COMBO_BOX = 5
        it_OPTION_BUTTON = 6
        it_BUTTON_COMBO = 7
        it_MATRIX = 8
        it_GRID = 9
    End Enum

    Public Enum BoDataType
        dt_SHORT_TEXT = 1
        dt_LONG_TEXT = 2
        dt_DATE = 3
        dt_SHORT_NUMBER = 4
        dt_LONG_NUMBER = 5
        dt_QUANTITY = 6
        dt_PRICE = 7
        dt_RATE = 8
        dt_MEASURE = 9
        dt_SUM = 10
        dt_PERCENT = 11
    End Enum

    Public Enum BoFieldsType
        ft_NotDefined = 0
        ft_AlphaNumeric = 1
        ft_Text = 2
        ft_Date = 3
        ft_ShortNumber = 4
        ft_Integer = 5
        ft_Float = 6
        ft_Quantity = 7
        ft_Price = 8
        ft_Rate = 9
        ft_Measure = 10
        ft_Sum = 11
        ft_Percent = 12
    End Enum

    Public Enum BoFormMode
        fm_FIND_MODE = 0
        fm_OK_MODE = 1
        fm_UPDATE_MODE = 2
        fm_ADD_MODE = 3
        fm_VIEW_MODE = 4
        fm_EDIT_MODE = 5
    End Enum

    Public Enum BoFormStateEnum
        fs_Restore = 1
        fs_Maximized = 2
        fs_Minimized = 3
    End Enum

    Public Enum BoFormBorderStyle
        fbs_Sizable = 1
    End Enum

    Public Enum BoMessageTime
        bmt_Short = 1
        bmt_Medium = 2
        bmt_Long = 3
    End Enum

    Public Enum BoStatusBarMessageType
        smt_Warning = 1
        smt_Error = 2
        smt_Success = 3
    End Enum

    Public Enum BoSearchKey
        psk_Index = 0
        psk_ByValue = 1
    End Enum

    Public Enum BoMatrixSelect
        ms_Single = 1
        ms_Multi = 2
        ms_Auto = 3
    End Enum

    Public Enum BoOrderType
        ot_SelectionOrder = 0
    End Enum

    Public Enum BoModifiersEnum
        mt_None = 0
    End Enum

    Public Enum BoGridColumnType
        gct_EditText = 0
        gct_ComboBox = 1
        gct_CheckBox = 2
    End Enum

    Public Enum BoCellClickType
        ct_Regular = 0
    End Enum

    Public Enum BoDataTableXmlSelect
        dxs_All = 0
        dxs_DataOnly = 1
    End Enum

End Namespace
