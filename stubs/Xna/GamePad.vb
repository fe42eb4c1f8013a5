' Stand-in for the XNA pad API: one pad, not connected until the host sets its state.
Namespace Microsoft.Xna.Framework

    Public Enum PlayerIndex
        One
        Two
        Three
        Four
    End Enum

    Public Structure Vector2
        Public X As Single
        Public Y As Single
    End Structure

    Namespace Input

        Public Enum Buttons
            A
            B
            DPadDown
            LeftStick
            RightStick
        End Enum

        Public Structure GamePadThumbSticks
            Public Right As Vector2
        End Structure

        Public Structure GamePadState
            Public IsConnected As Boolean
            Public ThumbSticks As GamePadThumbSticks
            Friend held As Buttons()

            Public Function IsButtonDown(ByVal button As Buttons) As Boolean
                Return IsConnected AndAlso held IsNot Nothing AndAlso Array.IndexOf(held, button) >= 0
            End Function
        End Structure

        Public NotInheritable Class GamePad
            Private Shared state As GamePadState

            Public Shared Function GetState(ByVal index As PlayerIndex) As GamePadState
                ' In this stub, any index other than PlayerIndex.One always reads as a
                ' disconnected pad, unlike XNA, which reads the actual state of each of the four
                ' controllers.
                If index <> PlayerIndex.One Then Return New GamePadState()
                Return state
            End Function

            ''' <summary>Host: the pad connected with these buttons held.</summary>
            Public Shared Sub SetButtons(ByVal ParamArray held() As Buttons)
                state.IsConnected = True
                state.held = held
            End Sub

            ''' <summary>Host: the right thumbstick.</summary>
            Public Shared Sub SetRightStick(ByVal x As Single, ByVal y As Single)
                state.ThumbSticks.Right.X = x
                state.ThumbSticks.Right.Y = y
            End Sub

            ''' <summary>Host: the pad disconnected.</summary>
            Public Shared Sub Disconnect()
                state = New GamePadState()
            End Sub
        End Class

    End Namespace

End Namespace
