Imports System.IO
Imports Xunit

' SettingsBase on a "Key,Value" CSV file.
Public Class SettingsTests
    Implements IDisposable

    Private ReadOnly FilePath As String = Path.Combine(Path.GetTempPath, "xcf_settings_" & Guid.NewGuid.ToString("N") & ".csv")

    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(FilePath)
    End Sub

    Private Function Loaded(ParamArray Lines As String()) As solvodexCoreF.SettingsBase
        File.WriteAllLines(FilePath, {"Key,Value"}.Concat(Lines))
        Dim S As New solvodexCoreF.SettingsBase
        S.Load(FilePath)
        Return S
    End Function

    <Fact>
    Public Sub LoadSaveReload()
        Dim S = Loaded("xKey,key123", "RequireSignature,True", "FormWidth,400", "EnableDeviceSignature_MinAmount,12.50", "Station,Front, left")
        Assert.Equal("key123", S.xKey)
        Assert.True(S.RequireSignature)
        Assert.Equal(400, S.FormWidth)
        Assert.Equal(12.5D, S.EnableDeviceSignature_MinAmount)
        ' Unknown keys go to AdditionalParameters; extra fields are joined to the last column.
        Assert.Equal("Front, left", S.AdditionalParameters("Station"))

        S.Save(FilePath)
        Assert.Equal({"Key,Value", "xKey,key123", "RequireSignature,True", "EnableDeviceSignature_MinAmount,12.50", "FormWidth,400", "Station,Front, left"}, File.ReadAllLines(FilePath))
        Dim Again As New solvodexCoreF.SettingsBase
        Again.Load(FilePath)
        Assert.Equal(S.ToList(False), Again.ToList(False))
    End Sub

    <Fact>
    Public Sub Load_AliasRules()
        Dim S = Loaded("SourceKey,src9", "CorpName,Corp Inc", "CorpNumber,555-0100", "ShowGiftMenu,True")
        Assert.Equal("src9", S.xKey)
        Assert.Equal("Corp Inc", S.Merchant_DBA)
        Assert.Equal("555-0100", S.Merchant_Phone)
        Assert.True(S.ShowMenuGift)
    End Sub

    <Fact>
    Public Sub Load_NoRows_Refused()
        Dim Ex = Assert.Throws(Of Exception)(Sub() Loaded())
        Assert.Equal("Settings: No data found", Ex.Message)
    End Sub

    <Fact>
    Public Sub Update_KeepsListedDefaults()
        ' ShowMenu is listed in the file with its default value: Save drops it, Update keeps it.
        Dim S = Loaded("ShowMenu,True", "DeviceName,Lane 1")
        S.Update(FilePath)
        Assert.Equal({"Key,Value", "DeviceName,Lane 1", "ShowMenu,True"}, File.ReadAllLines(FilePath))
        Assert.Equal({"DeviceName,Lane 1"}, Loaded("ShowMenu,True", "DeviceName,Lane 1").ToList(True))
    End Sub

    <Fact>
    Public Sub ToListAndFilterDefaultValues()
        Dim S As New solvodexCoreF.SettingsBase With {.DeviceIP = "127.0.0.1", .ShowMenuSearch = False}
        Assert.Equal(2, S.FilterDefaultValues.Count)
        Assert.Equal("False", S.FilterDefaultValues("ShowMenuSearch"))
        Dim All = S.ToList(False, "=")
        Assert.Contains("DeviceIP=127.0.0.1", All)
        Assert.Contains("ShowMenu=True", All)
        Assert.Equal(GetType(solvodexCoreF.SettingsBase).GetFields.Length, All.Count)
    End Sub

    <Fact>
    Public Sub ToClass_CopiesEveryField()
        Dim S = Loaded("DeviceName,Lane 2", "Theme,dark")
        Dim Target As New solvodexCoreF.SettingsBase With {.PrinterName = "Receipts"}
        S.ToClass(Target)
        Assert.Equal("Lane 2", Target.DeviceName)
        Assert.Equal("", Target.PrinterName) ' empty values are copied too
        Assert.Equal("dark", Target.AdditionalParameters("Theme"))
    End Sub

End Class
