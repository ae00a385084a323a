Imports System.Runtime.InteropServices

' The Guid is the appid that Label2_Click passes to netsh.
<Assembly: Guid("6f1c2d7e-3b4a-4e8f-9a51-2c7d8e0b4f13")>
