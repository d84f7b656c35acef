Imports System.Reflection
Imports System.Diagnostics
Imports System.Windows
Imports Prism.Commands
Imports System.IO
Imports GaldeLio.Common6.Metrics

Namespace HWMonitor6
	''' <summary>
	''' Interaction logic for AboutWindow.xaml
	''' </summary>
	Partial Class AboutDialog

		''' <summary>
		''' The watcher is created together with this dialog and receives both the OK click and the
		''' license link click, so every tracked action on the dialog goes through this one
		''' instance.
		''' </summary>
		Private ReadOnly _WindowWatcher As New WindowWatcher(Me)

		Private _AdditionalLicenseTextFilename As String


		''' <summary>
		''' Setting DialogResult ends the modal loop started by ShowDialog in ExecuteDisplay; the
		''' watcher is told first, so the OK action is recorded before the window goes away.
		''' </summary>
		Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
			_WindowWatcher.UserClickedOk()
			DialogResult = True
		End Sub

		''' <summary>
		''' Reads ProductVersion from the version resource of the file at the assembly's location,
		''' not from the assembly's attributes, so the result is whatever string the build stamped
		''' into that file.
		''' </summary>
		Public Function GetInformationalVersion(ByVal myAssembly As Assembly) As String
			Dim MyFileVersion As FileVersionInfo = FileVersionInfo.GetVersionInfo(myAssembly.Location)
			Return MyFileVersion.ProductVersion
		End Function

		Private Sub AboutWindow_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
			Dim appTitle As String

			If My.Application.Info.Title <> "" Then
				appTitle = My.Application.Info.Title
			Else
				appTitle = System.IO.Path.GetFileNameWithoutExtension(My.Application.Info.AssemblyName)
			End If

			Title = String.Format("About {0}", appTitle)

			' Initialize the output fields.
			productnameTextBlock.Text = My.Application.Info.ProductName


			Dim versionInfo = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location)
			Dim fileVersion = versionInfo.FileVersion

			' The main version comes from the resource assembly, while the bracketed file version
			' comes from the executing assembly. The <= "" test is true for both an empty and a
			' Nothing string, and either case falls back to the assembly version.
			Dim avI As String = GetInformationalVersion(Application.ResourceAssembly)
			If avI <= "" Then
				avI = My.Application.Info.Version.ToString()
			End If

			versionTextBlock.Text = String.Format("Version {0} (v{1})", avI, fileVersion)

			' Only build parts above 17000 are decoded. The thousands are the year offset from
			' 2000 and the remainder is the day of that year, so one day is subtracted from
			' January 1. The private part packs hours times 100 plus minutes. For example, build
			' 23045 with private part 1430 gives year 2000 + 23, day 45, at 14 hours 30 minutes.
			If (versionInfo.FileBuildPart > 17000) Then
				Dim days As Integer = versionInfo.FileBuildPart
				Dim mins As Integer = versionInfo.FilePrivatePart
				' Any exception while building the date leaves builtTextBlock as it was and does
				' not break loading of the dialog.
				Try
					Dim init As Date = New DateTime(2000 + days \ 1000, 1, 1)
					init = init.AddDays(days Mod 1000)
					init = init.AddDays(-1)
					init = init.AddHours(mins \ 100)
					Dim buildDate As Date = init.AddMinutes(mins Mod 100)
					builtTextBlock.Text = String.Format("(Built: {0})", buildDate.ToString)
				Catch ex As Exception
					'Just don't display the build date
				End Try
			Else
				builtTextBlock.Text = ""
			End If

			copyrightTextBlock.Text = My.Application.Info.Copyright
			companyTextBlock.Text = My.Application.Info.CompanyName
			descriptionTextBlock.Text = My.Application.Info.Description

			' The link is shown only when License.txt is in the application directory. The path
			' stored here is what LicenseHyperLink_Click opens later, so Loaded must run before
			' that click can work.
			_AdditionalLicenseTextFilename = Path.Combine(My.Application.Info.DirectoryPath, "License.txt")
			AdditionaLicenseTextBlock.Visibility = If(File.Exists(_AdditionalLicenseTextFilename), Visibility.Visible, Visibility.Collapsed)
		End Sub

		''' <summary>
		''' This shared command lets any window open the dialog by passing itself as the parameter,
		''' which becomes the dialog's owner.
		''' </summary>
		Public Shared Property DisplayCommand As DelegateCommand(Of Window) = New DelegateCommand(Of Window)(AddressOf ExecuteDisplay)

		Public Shared Sub ExecuteDisplay(owner As Window)
			Dim dialog As New AboutDialog With {.Owner = owner}
			' ShowDialog blocks until the dialog is dismissed, for example by OkButton_Click
			' setting DialogResult.
			dialog.ShowDialog()
			dialog.Close()
		End Sub

		Private Sub LicenseHyperLink_Click(sender As Object, e As RoutedEventArgs) Handles LicenseHyperLink.Click
			_WindowWatcher.TrackEvent("LicenseHyperLink")
			' Any exception from Process.Start, such as one for a missing file, is swallowed. The
			' tracking call above still runs first.
			Try
				Process.Start(_AdditionalLicenseTextFilename)
			Catch ex As Exception

			End Try
		End Sub
	End Class
End Namespace
