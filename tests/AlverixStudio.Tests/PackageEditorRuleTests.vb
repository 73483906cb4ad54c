Imports Alverix.Studio.Shell

''' <summary>
''' The command rules both package editors rest on: the msiexec command they generate and read
''' back, and the PowerShell commands of MSIX packages.
''' </summary>
Public Class PackageEditorRuleTests

    <Fact>
    Public Sub MsiCommandReadBackKeepsPathUiModeArgumentsAndProperties()
        ' What the metadata editor reads from a stored install command to fill its MSI helper.
        Dim command = "msiexec.exe /i ""{PackageContent}\sub\My App.msi"" /qb /norestart /l*v install.log ALLUSERS=1 INSTALLDIR=""C:\Program Files\App"""
        Assert.Equal("sub\My App.msi", PackageEditorUtilities.ExtractMsiPathFromCommand(command, "/i"))
        Assert.Equal("", PackageEditorUtilities.ExtractMsiPathFromCommand(command, "/x"))
        Assert.Equal("qb", PackageEditorUtilities.InferMsiUiModeFromCommand(command))

        Dim tokens = PackageEditorUtilities.ExtractMsiInstallOnlyTokens(command)
        Dim properties = tokens.Where(AddressOf PackageEditorUtilities.LooksLikeMsiProperty).ToList()
        Assert.Equal({"/l*v", "install.log"}, tokens.Except(properties))
        Assert.Equal({"ALLUSERS=1", "INSTALLDIR=""C:\Program Files\App"""}, properties)
        ' Writing the properties back one per line gives the same arguments again.
        Assert.Equal(properties, PackageEditorUtilities.BuildMsiPropertyArguments(String.Join(vbCrLf, properties)))
    End Sub

    <Fact>
    Public Sub MsiUiModeFollowsTheStrongestSwitchAndDefaultsWithoutOne()
        Assert.Equal("qn", PackageEditorUtilities.InferMsiUiModeFromCommand("msiexec.exe /i a.msi /qb /qn"))
        Assert.Equal("quiet", PackageEditorUtilities.InferMsiUiModeFromCommand("msiexec.exe /x a.msi /q"))
        Assert.Equal("default", PackageEditorUtilities.InferMsiUiModeFromCommand("msiexec.exe /i a.msi /qn+"))
    End Sub

    <Fact>
    Public Sub MsiPropertyLinesAreQuotedOnlyWhenTheValueHasBlanks()
        Dim arguments = PackageEditorUtilities.BuildMsiPropertyArguments(
            "INSTALLDIR=C:\Program Files\App" & vbLf & "  " & vbCr & "TITLE=""a b""" & vbCrLf & "NOTE=say ""hi"" there" & vbLf & "=kept as written" & vbLf & "LOG=1")
        Assert.Equal({"INSTALLDIR=""C:\Program Files\App""", "TITLE=""a b""", "NOTE=""say """"hi"""" there""", "=kept as written", "LOG=1"}, arguments)
        Assert.False(PackageEditorUtilities.LooksLikeMsiProperty("allusers=1"))
        Assert.True(PackageEditorUtilities.IsMsiUiOrRestartSwitch("""/norestart"""))
    End Sub

    <Fact>
    Public Sub MsiPathForACommandIsPlacedUnderThePackageContent()
        Assert.Equal("{PackageContent}\setup.msi", PackageEditorUtilities.NormalizeMsiPathForCommand("content/setup.msi"))
        Assert.Equal("{PackageContent}\a.msi", PackageEditorUtilities.NormalizeMsiPathForCommand("{PackageContent}\a.msi"))
        Assert.Equal("", PackageEditorUtilities.NormalizeMsiPathForCommand("  "))
    End Sub

    <Fact>
    Public Sub MsixInstallCommandIsReadBackFromThePowerShellItWasBuiltAs()
        ' Built the way the editors build it, then read back the way they restore their MSIX helper.
        Dim install = PackageEditorUtilities.BuildPowerShellCommand(
            "Add-AppxProvisionedPackage -Online -PackagePath " & PackageEditorUtilities.PowerShellQuotedPackageContentPath("apps/My App.msix") &
            " -LicensePath " & PackageEditorUtilities.PowerShellQuotedPackageContentPath("lic/O'Brien.xml"))
        Assert.Equal("powershell.exe -NoProfile -ExecutionPolicy Bypass -Command ""Add-AppxProvisionedPackage -Online -PackagePath '{PackageContent}\apps\My App.msix' -LicensePath '{PackageContent}\lic\O''Brien.xml'""", install)
        Assert.Equal("apps\My App.msix", PackageEditorUtilities.NormalizePackageContentPathForEditor(PackageEditorUtilities.ExtractPowerShellArgumentValue(install, "-PackagePath")))
        Assert.Equal("lic\O'Brien.xml", PackageEditorUtilities.NormalizePackageContentPathForEditor(PackageEditorUtilities.ExtractPowerShellArgumentValue(install, "-LicensePath")))
        Assert.Equal("", PackageEditorUtilities.ExtractPowerShellArgumentValue(install, "-DependencyPackagePath"))

        Dim uninstall = PackageEditorUtilities.BuildPowerShellCommand("Remove-AppxProvisionedPackage -Online -PackageName " & PackageEditorUtilities.ToPowerShellSingleQuotedLiteral("Contoso.App_1.0.0.0_x64__abc"))
        Assert.Equal("Contoso.App_1.0.0.0_x64__abc", PackageEditorUtilities.ExtractPowerShellArgumentValue(uninstall, "-PackageName"))
    End Sub

    <Fact>
    Public Sub PowerShellCommandEscapesItsPayloadAndKeepsEnvironmentPaths()
        Assert.Equal("powershell.exe -NoProfile -ExecutionPolicy Bypass -Command ""Write-Output """"a""""""", PackageEditorUtilities.BuildPowerShellCommand("Write-Output ""a"""))
        Assert.Equal("'%TEMP%\a.msix'", PackageEditorUtilities.PowerShellQuotedPackageContentPath("%TEMP%\a.msix"))
        Assert.Equal("''", PackageEditorUtilities.PowerShellQuotedPackageContentPath(""""""))
        ' A value that is not a PowerShell literal comes back as written.
        Assert.Equal("C:\x.msix", PackageEditorUtilities.ExtractPowerShellArgumentValue("Add-AppxPackage -Path ""C:\x.msix"" -Path other", "-path"))
    End Sub

    <Fact>
    Public Sub PackageTypesAndPackageFilesAreRecognised()
        Assert.Equal("msix", PackageEditorUtilities.NormalizePackageTypeForEditor("MSIX"))
        Assert.Equal("alverixClientUpgrade", PackageEditorUtilities.NormalizePackageTypeForEditor("ALVERIXCLIENTUPGRADE"))
        Assert.Equal("command", PackageEditorUtilities.NormalizePackageTypeForEditor("powershell"))
        Assert.Equal("command", PackageEditorUtilities.NormalizePackageTypeForEditor("something-new"))
        Assert.Equal("", PackageEditorUtilities.NormalizePackageTypeForEditor(" "))
        Assert.True(PackageEditorUtilities.IsMsixPackageFile("x\App.AppxBundle"))
        Assert.False(PackageEditorUtilities.IsMsixPackageFile("a.msix.zip"))
        Assert.Equal({"a", "b c"}, PackageEditorUtilities.GetNonEmptyLines(" a " & vbCrLf & vbCr & vbLf & "b c"))
    End Sub

End Class
