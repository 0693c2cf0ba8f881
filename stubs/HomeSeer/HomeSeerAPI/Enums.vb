' Stand-in for HomeSeer's HomeSeerAPI library (not the real library): the enumerations the plug-in uses.
' Only the names the plug-in's code uses exist. Where the code gives a number it is kept; the rest
' are plain distinct numbers chosen here.

Namespace HomeSeerAPI

    ''' <summary>Whether a value/status pair gives a status text, a control, or both.</summary>
    Public Enum ePairStatusControl
        Status = 1
        Control = 2
        Both = 3
    End Enum

    ''' <summary>What a control pair is used for.</summary>
    Public Enum ePairControlUse
        Not_Specified = 0
        _On = 1
        _Off = 2
    End Enum

    Public Class Enums

        ''' <summary>Event types a plug-in can register for with RegisterEventCB.</summary>
        Public Enum HSEvent
            LOG = 2
            STRING_CHANGE = 64
            VALUE_CHANGE = 1024
        End Enum

        ''' <summary>Device MISC bit flags. The six flags the setup page shows take the numbers the
        ''' plug-in's code casts (524288, 262144, 512, 4096, 256, 16), in the order it lists them.</summary>
        <Flags>
        Public Enum dvMISC As Integer
            INCLUDE_POWERFAIL = 1
            IS_SECURITY = 2
            NO_LOG = 4
            USES_CONTROL = 8
            STATUS_ONLY = 16
            SHOW_VALUES = 256
            AUTO_VOICE_COMMAND = 512
            SET_DOES_NOT_CHANGE_LAST_CHANGE = 4096
            NO_GRAPHICS_DISPLAY = 262144
            NO_STATUS_DISPLAY = 524288
        End Enum

        ''' <summary>A bit the plug-in keeps in its own report flags beside the dvMISC bits, so it
        ''' uses a bit no dvMISC flag uses.</summary>
        <Flags>
        Public Enum EnumReportTrackingFlags As Integer
            Report_Has_Graphic = &H1000000
        End Enum

        Public Enum eRelationship
            Not_Set = 0
            Parent_Root = 1
            Standalone = 2
            Child = 3
        End Enum

        <Flags>
        Public Enum eCapabilities
            CA_IO = 1
        End Enum

        ''' <summary>How a control pair is shown.</summary>
        Public Enum CAPIControlType
            Not_Specified = 1
            Values = 2
            Single_Text_from_List = 3
            TextList = 4
            Button = 5
            ValuesRange = 6
            ValuesRangeSlider = 7
            TextBox_Number = 8
            TextBox_String = 9
            Radio_Option = 10
            Color_Picker = 11
        End Enum

        Public Enum ConfigDevicePostReturn
            CallbackOnce = 1
        End Enum

    End Class

End Namespace
