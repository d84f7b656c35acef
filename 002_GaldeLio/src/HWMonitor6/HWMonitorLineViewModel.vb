Imports System.ComponentModel
Imports System.Windows.Media
Imports GaldeLio.HardwareServiceCore6

Namespace HWMonitor6
	Public Class HWMonitorLineViewModel
		Implements INotifyPropertyChanged

		Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) _
			Implements INotifyPropertyChanged.PropertyChanged

		Protected Friend Sub NotifyPropertyChanged(propName As String)
			RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
		End Sub

		Private _Line As Line
		Public Property Line As Line
			Get
				Return _Line
			End Get
			Set(value As Line)
				' Replacing the line also refreshes the derived Colour and Description. This is
				' the only path that sets Colour, because its setter is private.
				If _Line Is Nothing OrElse Not _Line.Equals(value) Then
					_Line = value
					NotifyPropertyChanged("Line")

					' A missing line still gets a visible entry: it is shown transparent with the
					' resource's unknown-line text.
					If _Line Is Nothing Then
						Me.Colour = Colors.Transparent
						Me.Description = My.Resources.HWMonitorResources.UnknownLineText
					Else
						' Line.Color holds a packed 0xRRGGBB value. Bits above the low 24 are
						' masked away and alpha is forced to 255, so &HFF8000 becomes red 255,
						' green 128, blue 0, fully opaque.
						Dim r As Integer = ((Line.Color And &HFF0000) >> 16)
						Dim g As Integer = ((Line.Color And &HFF00) >> 8)
						Dim b As Integer = ((Line.Color And &HFF) >> 0)

						Me.Colour = Color.FromArgb(255, r,g,b)
						' The description is prefixed with the line index, so index 3 with text
						' Door gives "3: Door". Setting Description directly later overrides this
						' until Line changes again.
						Me.Description = $"{Line.LineIndex}: {Line.Description}"
					End If

				End If
			End Set
		End Property

		Private _IsOn As Boolean
		Property IsOn As Boolean
			Get
				Return (_IsOn)
			End Get
			Set(value As Boolean)
				' A change is raised only on a real state change, so repeated updates with the
				' same value cause no binding refresh.
				If Not _IsOn.Equals(value) Then
					_IsOn = value
					NotifyPropertyChanged("IsOn")
				End If
			End Set

		End Property

		Private _Colour As Color
		Property Colour As Color
			Get
				Return (_Colour)
			End Get
			Private Set(value As Color)
				If Not _Colour.Equals(value) Then
					_Colour = value
					NotifyPropertyChanged("Colour")
				End If
			End Set

		End Property

		Private _Description As String
		Property Description As String
			Get
				Return (_Description)
			End Get
			Set(value As String)
				' String Equals compares by value, so setting the same text again raises nothing.
				If _Description Is Nothing OrElse Not _Description.Equals(value) Then
					_Description = value
					NotifyPropertyChanged("Description")
				End If
			End Set

		End Property

		''' <summary>
		''' A back-reference to the map entry for this line. The constructor does not set it.
		''' </summary>
		Private _LineMap As HWMonitorLineMap
		Public Property LineMap As HWMonitorLineMap
			Get
				Return _LineMap
			End Get
			Set(value As HWMonitorLineMap)
				If _LineMap Is Nothing OrElse Not _LineMap.Equals(value) Then
					_LineMap = value
					NotifyPropertyChanged("LineMap")
				End If
			End Set
		End Property

		Public Sub New(ByVal line As Line)
			Me.Line = line
		End Sub


	End Class
End Namespace
