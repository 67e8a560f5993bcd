Imports System.ComponentModel
<ToolboxBitmap(GetType(SerialPortManager), "SerialPort.bmp"),
 Description("A serial port manager for communicating with SmartSwitch controllers."),
 DisplayName("Serial Port Manager"), ToolboxItem(True),
 Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class SerialPortManager
    Inherits UserControl

End Class
