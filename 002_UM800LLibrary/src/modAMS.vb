<DebuggerNonUserCode()> _
Module modAMS

    ''' <summary>
    ''' For most pairs, the IN id is the OUT id plus one, for example &amp;H10 and &amp;H11. Some
    ''' OUT ids have no IN partner.
    ''' </summary>
    Public Enum REPORT_ID As Byte

        'Firmware Info Report
        OUT_FIRM_HARDW_ID = &H10
        IN_FIRM_HARDW_ID = &H11

        'Active Mode Report
        OUT_ACTIVE_MODE = &H12
        IN_ACTIVE_MODE = &H13

        'Set Antenna Power Report
        IN_WRITE_ANTENNA_OUTPUT_POWER = &H14

        'Reset CPU
        OUT_CPU_RESET = &H16

        'Antenna Power Report
        OUT_ANTENNA_POWER = &H18
        IN_ANTENNA_POWER = &H19

        'Control Dido reports
        OUT_CONTROL_DIDO = &H20
        IN_CONTROL_DIDO = &H21

        'Register Reports
        OUT_WRITE_REG = &H1A
        IN_WRITE_REG = &H1B
        OUT_READ_REG = &H1C
        IN_READ_REG = &H1D

        'Antenna Channel Select Report
        OUT_ANTENNA_CHANNEL_SELECT = &H1E
        IN_ANTENNA_CHANNEL_SELECT = &H1F

        'Inventory Report
        OUT_INVENTORY = &H31
        IN_INVENTORY = &H32

        'Select Tag Report
        OUT_SELECT_TAG = &H33
        IN_SELECT_TAG = &H34

        'Gen2 Write to Tag Report
        OUT_WRITE_TO_TAG = &H35
        IN_WRITE_TO_TAG = &H36

        'Gen2 Read from Tag Report
        OUT_READ_FROM_TAG = &H37
        IN_READ_FROM_TAG = &H38

        'Multi-tag Write to Tag Report
        OUT_MULTI_WRITE_TAG = &H39

        'Multi-tag Read from Tag Report
        OUT_MULTI_READ_TAG = &H3B

        'Search Report
        OUT_SEARCH_TAG = &H3D

        'Inventory 6b tag
        OUT_INVENTORY_6B_ID = &H3F
        IN_INVENTORY_6B_ID = &H40

        'Change Frequency
        OUT_CHANGE_FREQ = &H41
        IN_CHANGE_FREQ = &H42

        'Get RSSI Reports
        OUT_INVENTORY_RSSI = &H43
        IN_INVENTORY_RSSI = &H44

        'NXP Commands
        OUT_NXP_COMMAND = &H45
        IN_NXP_COMMAND = &H46

        OUT_REGS_COMPLETE = &H57
        IN_REGS_COMPLETE = &H58

        'Gen2 Config Reports
        OUT_GEN2_CONFIG = &H59
        IN_GEN2_CONFIG = &H5A

        'Autotune command
        IN_ANTENNA_TUNER = &H5B

        'Auto scan
        OUT_AUTO_SCAN = &H5D

        'Lock/Kill reports
        OUT_MULTI_LOCK_TAG = &H61
        OUT_KILL_TAG = &H63

        OUT_DIRECT_COMMAND = &H65

        'EEP
        OUT_EEP_WRITE = &H22
        OUT_EEP_READ = &H24

        OUT_TEST_COMMANDS = &HF0
    End Enum

End Module
