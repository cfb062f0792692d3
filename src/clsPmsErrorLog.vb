' The program's error log class. The reports only create it; no member of it is called.
Public Class clsPmsErrorLog
End Class
