' Plain value structures with no behaviour: a date and time split into Short fields, a
' file-version record, a security-attributes record and a set of form control options.
Namespace Classes
  ''' <summary>
  ''' Each field is a 16-bit Short and, with the default sequential layout, sits in declaration
  ''' order, year first and milliseconds last.
  ''' </summary>
  Public Structure SYSTEMTIME
    Dim wYear As Short
    Dim wMonth As Short
    Dim wDayOfWeek As Short
    Dim wDay As Short
    Dim wHour As Short
    Dim wMinute As Short
    Dim wSecond As Short
    Dim wMilliseconds As Short
  End Structure

  Public Structure VS_FIXEDFILEINFO
    Dim dwSignature As Integer
    Dim dwStrucVersion As Integer
    Dim dwFileVersionMSl As Short
    Dim dwFileVersionMSh As Short
    Dim dwFileVersionLSl As Short
    Dim dwFileVersionLSh As Short
    Dim dwProductVersionMSl As Short
    Dim dwProductVersionMSh As Short
    Dim dwProductVersionLSl As Short
    Dim dwProductVersionLSh As Short
    Dim dwFileFlagsMask As Integer
    Dim dwFileFlags As Integer
    Dim dwFileOS As Integer
    Dim dwFileType As Integer
    Dim dwFileSubtype As Integer
    Dim dwFileDateMS As Integer
    Dim dwFileDateLS As Integer
  End Structure

  Public Structure SECURITY_ATTRIBUTES
    Dim nLength As Integer
    Dim lpSecurityDescriptor As Integer
    Dim bInheritHandle As Integer
  End Structure

  ''' <summary>
  ''' Structure fields start at their defaults, so a new CONTROL_PARMS has width 0, caption Nothing
  ''' and every switch False.
  ''' </summary>
  Public Structure CONTROL_PARMS
    Dim width As Integer
    Dim NoNewLine As Boolean
    Dim Visible As Boolean
    Dim caption As String
    Dim Multiline As Integer
    Dim password As Boolean
    Dim Sorted As Boolean
    Dim ListIndex As Integer
    Dim OnChange As Boolean
    Dim ExpandColumns As Integer
  End Structure

End Namespace
