' Helpers that move logical focus from a WPF element to an ancestor, and report whether an object
' is in design mode.
Imports System.Windows

Namespace Controls.WPF

    Module Controls
        Public Sub RemoveFocus(FrameworkElement As FrameworkElement)

            Dim parentControl As FrameworkElement = FrameworkElement.Parent

            ' Skips ancestors that are non-focusable input elements; stops at a focusable or
            ' non-input parent, or Nothing.
            Do While parentControl IsNot Nothing AndAlso TypeOf parentControl Is IInputElement AndAlso Not CType(parentControl, IInputElement).Focusable
                parentControl = parentControl.Parent
            Loop

            Windows.Input.FocusManager.SetFocusedElement(Windows.Input.FocusManager.GetFocusScope(FrameworkElement), parentControl)

        End Sub

        Public Function IsInDesignMode(Control As DependencyObject) As Boolean
            Dim result As Boolean

            ' Nothing gives False, the Boolean default.
            If Not Control Is Nothing Then
                result = ComponentModel.DesignerProperties.GetIsInDesignMode(Control)
            End If

            Return result
        End Function

    End Module

End Namespace
