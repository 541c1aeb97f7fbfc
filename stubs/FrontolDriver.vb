' Stand-in for Frontol's COM object "FrontolDriver.Main": OnStart only creates it, to see that the
' library is registered, and calls nothing on it.
<System.Runtime.InteropServices.ProgId("FrontolDriver.Main")>
Public Class FrontolDriverMain
End Class
