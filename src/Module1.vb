''' <summary>
''' Holds program-wide state as public module fields, so any code in the project reads and writes
''' the same values without passing them around, plus a fixed array of labels for GNSS readings and
''' Modbus settings.
''' </summary>
Module Module1
    ''' <summary>
    ''' Both names take the trailing As Byte, so each starts at 0 and holds only 0 to 255.
    ''' </summary>
    Public done, nomoreloggings As Byte
    ''' <summary>
    ''' Created once when the module is first used, so every caller shares this one table instance.
    ''' </summary>
    Public dtTest As DataTable = New DataTable()
    ''' <summary>
    ''' Both are Short, limiting them to -32768 through 32767.
    ''' </summary>
    Public readregstart, address As Short
    Public baud, parity As Byte
    Public gLab4 As Byte
    Public toggle As Byte

    ''' <summary>
    ''' Holds 37 labels at indices 0 to 36, with the five Modbus settings at 32 through 36;
    ''' inserting an entry shifts every later index.
    ''' </summary>
    Public registerlist As String() = New String() {
        "GNSS quality",
        "Satellites in use",
        "Navigation Mode",
        "Year",
        "Month",
        "Day",
        "Hour",
        "Minute",
        "Second",
        "Decimal second",
        "Latitude degrees",
        "Latitude degrees decimals",
        "Latitude minutes",
        "Latitude seconds",
        "Latitude thousandth minutes",
        "Latitude North/South",
        "Longitude degrees",
        "Longitude degrees decimals",
        "Longitude minutes",
        "Longitude seconds",
        "Longitude thousandth minutes",
        "Longitude East/West",
        "Altitude",
        "Altitude unit",
        "Velocity",
        "Velocity unit",
        "Course over ground",
        "Positional dilution of precision",
        "Horisontal dilution of precision",
        "Vertical dilution of precision",
        "USB mode",
        "GNSS Receiver Mode",
        "Modbus address",
        "Modbus baud",
        "Modbus parity",
        "Modbus Stop bit",
        "Modbus set parameters"
        }

End Module
