' Builds a LicenseSpring Configuration for this application. The stored API key, shared key and
' product code are combined with the executing assembly's name and version, plus ExtendedOptions
' that collect network info and use a non-empty license key as the hardware ID.
Imports LicenseSpring

Public NotInheritable Class LicenseConfigFactory
	Private Shared ReadOnly LS_APP_API_KEY As String = "YOUR_LICENSESPRING_API_KEY"

	Private Shared ReadOnly LS_APP_SHARED_KEY As String = "YOUR_LICENSESPRING_SHARED_KEY"

	Private Shared ReadOnly LS_APP_PRODUCT_CODE As String = "YOUR_LICENSESPRING_PRODUCT_CODE"

	Public Shared Function CreateConfiguration(ByVal ls_current_license_key As String) As Configuration
		Dim licenseSpringExtendedOptions As LicenseSpring.ExtendedOptions

		'INSTANTIATE EXTENDED OPTIONS
		If ls_current_license_key <> String.Empty Then
			licenseSpringExtendedOptions = SetHardwareID(ls_current_license_key)
		Else
			' VB compares Nothing as equal to String.Empty, so a Nothing key also takes this
			' branch and no hardware ID is set.
			licenseSpringExtendedOptions = SetHardwareID(String.Empty)
		End If

		' GetExecutingAssembly is the assembly holding this class, which need not be the entry
		' executable.
		Dim licenseSpringConfiguration As New LicenseSpring.Configuration(LS_APP_API_KEY, LS_APP_SHARED_KEY, LS_APP_PRODUCT_CODE, Reflection.Assembly.GetExecutingAssembly().GetName().Name.ToString(), Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString(), licenseSpringExtendedOptions)
		Return licenseSpringConfiguration
	End Function

	Private Shared Function SetHardwareID(ByVal hardwareID As String) As LicenseSpring.ExtendedOptions
		Dim extendedOptions As New LicenseSpring.ExtendedOptions With {
			.CollectNetworkInfo = True
		}
		If hardwareID <> String.Empty Then extendedOptions.HardwareID = hardwareID
		Return extendedOptions
	End Function

End Class
