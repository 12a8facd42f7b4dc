Public Class eeprom
End Class
