''' <summary>
''' Maps numeric debugger error codes to readable message strings. A private shared array holds one
''' message per code, and the code is used directly as the array index, so each message's position
''' in the list is what gives it its meaning. The single shared lookup function checks the code
''' against the array's upper bound and returns a generic fallback message for any code past the
''' end. No instance is needed, because all state is shared and is initialized once when the class
''' is first used, and the shown code only ever reads the array.
''' </summary>
Public Class JDB_ErrorText
    ''' <summary>
    ''' Order is the whole contract here: the entry at index n is the text for code n, so code 0
    ''' means success, and inserting or removing an entry anywhere shifts the message of every later
    ''' code. New messages therefore belong at the end of the list. Some entries contain a %s
    ''' placeholder that this class never fills in, so callers receive that text unchanged and must
    ''' substitute any value themselves.
    ''' </summary>
    Private Shared errorText() As String = {
        "OK",
        "Failed to open pipe",
        "Engine fialed to start",
        "Error reading pipe",
        "Command failed",
        "Bad file name",
        "File not found",
        "Symbol management error",
        "Memory allocaton error",
        "Debug data syntax error",
        "Unknown command",
        "Failed to get file name from address",
        "Parameter count incorrect",
        "DLL load failed",
        "Line number not found",
        "No files",
        "Failed to set breakpoint",
        "Not a breakpoint number",
        "Breakpoint not found",
        "Invalid count value",
        "Symbol not found",
        "Invalid symbol entry",
        "Module not found",
        "CPU mapping not found",
        "Error parsing XML input",
        "Unknown CPU specified",
        "CPU Descriptor not found",
        "Unknown device specified",
        "Unknown register type specified",
        "Error reading CPU descriptor (SVD)",
        "Pod hardware error",
        "Command not implemented",
        "CPU in debug data not supported",
        "Expression syntax error",
        "Disassembler parameter error",
        "Address range invalid",
        "Command Parameter Error",
        "Pod not connected",
        "Scope unknown",
        "Failed to connect to pod",
        "Unknown host interface",
        "Specified pod not found",
        "Pod command execution error",
        "Pod failed to connect to target CPU",
        "Error while loading target memory image",
        "Flash transfer failed",
        "Target module init failed",
        "Failed to set breakpoint in target",
        "Error configuring target pod",
        "Failed to connect to target pod",
        "Running Response Replces this message",
        "Failed to halt target",
        "The breakpoint table is full, please delete some breakpoints to proceed",
        "Pod failed to clear breakpoint",
        "Unknown breakpoint in pod interface",
        "Already have breakpoint at this address",
        "Failed to set system breakpoint",
        "Failed to find function exit",
        "Failed to build stack frame",
        "Parameter syntax error",
        "Variable Object not Found",
        "Failed to get function name from address",
        "IDBE license code size exceeded",
        "IDBE demo expired, please purchase a license",
        "IDBE license breakpoint count exceeded, please contact sales@vendor.example to upgrade your license",
        "Data Breakpoints Not Allowed On Non Atomic Types",
        "Failed To Set Data Breakpoint",
        "Failed To Open Hex File",
        "Disassembly Failed",
        "Do not send response to command",
        "Already at cursor position",
        "No RTOS data available",
        "IDBE License watch variable count exceeded",
        "Unknown Debug Pod Specified",
        "Unknown Debug Pod Connection Type Specified",
        "Unknown radix selection received, defaulted to hexadecimal",
        "Segger simple Trace Not Available",
        "Failed to get trace buffer data",
        "Wrong target MCU selected, check project build options",
        "Error writing to EEPROM",
        "Failed sending device data (from device XML file) to debug pod",
        "Failed sending I/O access data to debug pod",
        "Failed trying to set debug pod interface",
        "Failed getting decsriptive strings from debug pod",
        "Error writing to USB driver",
        "USB Commnd timeout",
        "Atmel[0xA0] - Command Failure",
        "Atmel[0xA1] - Illegal parameter",
        "Atmel[0xA2] - Illegal memory type",
        "Atmel[0xA3] - Illegal memory range",
        "Atmel[0xA4] - Illegal emulator mode",
        "Atmel[0xA5] - Illegal MCU state",
        "Atmel[0xA6] - Illegal value",
        "Atmel[0xA7] - Reserved",
        "Atmel[0xA8] - Illegal breakpoint",
        "Atmel[0xA9] - Illegal JTAG ID",
        "Atmel[0xAA] - Illegal command",
        "Atmel[0xAB] - No target power",
        "Atmel[0xAC] - debugWIRE sync failed",
        "Atmel[0xAD] - Illegal power state",
        "Atmel pod firmware not compatible with JDB - Please contact support@vendor.example",
        "Demo license has expired, please purchase a license from sales@vendor.example",
        "Please refresh the debugger options by selecting the correct options in 'Project->Build Options->Debugger/Download Interface' and click Ok, even if you didn't make any changes.",
        "The selected MCU [%s] may not be currently supported, please email support@vendor.example and report the device type.",
        "Error reading flash memory during compare, flash programming aborted",
        "The selected MCU does not support software breakpoints and all hardware breakpoints are in use, please disable or delete a breakpoint and insert the breakpoint again",
        "JDB-AVR Failed to program DWEN, not possible to proceed",
        "Failed to launch dedbugWIRE",
        "Disable DWEN is only valid for debugWIRE interfaces, request ignored",
        "Failed to configure the CMSIS library, please ensure debug pod is connected",
        "Failed to find any CMSIS-DAP interfaces, please ensure debug pod is connected",
        "The selected debug pod is not connected, please check connections and the pod selected in the Project/Options/Debug and Download dialog",
        "Step timeout",
        "BOOTRST Fuse not programmed, required for boot-loader",
        "BOOTRST is programmed, not required for application",
        "Failed to enter programming mode, check target connections and ensure DWEN fuse is not programmed",
        "Failed to verify fuses",
        "Failed to verify flash",
        "Failed to verify EEPROM",
        "Failed to program fuses",
        "Failed to program flash",
        "Failed to program EEPROM"
    }

    ''' <summary>
    ''' The code arrives as a UInteger, so a negative value can never reach the lookup. The only
    ''' input that needs guarding against is one that is too large for the table.
    ''' </summary>
    Public Shared Function getErrorText(ByVal eError As UInteger) As String
        Dim e As String
        ' GetUpperBound(0) returns the last valid index, which is the entry count minus one. For
        ' example, if the array held 10 entries, the upper bound would be 9, so code 9 would
        ' return the last message and code 10 would take the fallback branch. Comparing a UInteger
        ' with an Integer makes VB widen both to Long, so even very large codes are compared
        ' correctly rather than wrapping around.
        If eError > errorText.GetUpperBound(0) Then
            e = "Unknown error code"
        Else
            ' CInt cannot overflow at this point, because the check above has already ensured that
            ' eError is no larger than the upper bound, and that bound always fits in an Integer.
            e = errorText(CInt(eError))
        End If
        Return e
    End Function
End Class
