' Decides whether one of three sound-setting sections is shown for the selected sound notification
' type. The first bound value is the notification type. The second is a string naming the section
' that asks: "Voice", "Audio" or "System". A section is visible when the type includes it, so a
' combined type such as VoiceAndAudio shows two sections.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports Near.Core.Entities.Enums

Namespace Util.ValueConverters
Public Class AudioTypeToVisibility
    Implements IMultiValueConverter


    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        ' Until both bindings resolve, the section stays collapsed instead of failing the casts
        ' below.
        If values.Any(Function(e) e Is DependencyProperty.UnsetValue) Then Return Visibility.Collapsed

        Dim audioType As SoundNotificationTypes
        Dim visibilityType As String

        audioType = DirectCast(values(0), SoundNotificationTypes)
        visibilityType = DirectCast(values(1), String)

        If visibilityType = "Voice" Then
            Select Case audioType
                ' Each of these three types includes voice. For example, VoiceAndPing matches here
                ' and also in the "System" branch, so both of those sections appear.
                Case SoundNotificationTypes.Voice, SoundNotificationTypes.VoiceAndAudio, SoundNotificationTypes.VoiceAndPing
                    Return Visibility.Visible
                Case Else
                    Return Visibility.Collapsed
            End Select
        ElseIf visibilityType = "Audio" Then
            If audioType = SoundNotificationTypes.CustomAudio OrElse audioType = SoundNotificationTypes.VoiceAndAudio Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        ElseIf visibilityType = "System" Then
            If audioType = SoundNotificationTypes.SystemPing OrElse audioType = SoundNotificationTypes.VoiceAndPing Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        Else
            Return False
        End If

    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
