''' <summary>
''' The settings of the example application: one scalar and one list setting.
''' </summary>
Public NotInheritable Class ExampleSettings
    Inherits ApplicationSettingsBase

    ''' <summary>
    ''' When no user value is stored, the default string is parsed, so Answer reads 42 on a fresh
    ''' profile.
    ''' </summary>
    <UserScopedSetting, DefaultSettingValue("42")>
    Public ReadOnly Property Answer As Integer
        Get
            Return CInt(Me("Answer"))
        End Get
    End Property

    <UserScopedSetting, DefaultSettingValue("<?xml version=""1.0"" encoding=""utf-16""?>
<ArrayOfString xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"">
  <string>a</string>
  <string>b</string>
</ArrayOfString>")>
    Public ReadOnly Property Recent As StringCollection
        Get
            ' The default is a string array serialized as XML, so a fresh profile gives a
            ' collection of "a" and "b".
            Return CType(Me("Recent"), StringCollection)
        End Get
    End Property
End Class
