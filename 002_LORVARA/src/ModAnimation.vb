Imports System.Windows.Media.Animation

Namespace LORVARA
''' <summary>
''' 界面动画，用 WPF 自带的动画实现。
''' </summary>
Public Module ModAnimation

    ''' <summary>
    ''' 大于 0 时，控件的变化视为由代码引起：带 Setup 的控件不写入设置。增减必须成对。
    ''' </summary>
    Public AniControlEnabled As Integer = 0

    ''' <summary>
    ''' 一个尚未开始的动画，由 Aa 开头的函数创建，交给 AniStart 开始。
    ''' </summary>
    Public Class AniData
        ''' <summary>
        ''' Runs the animation when called; creating an AniData does nothing until AniStart invokes
        ''' this.
        ''' </summary>
        Public Start As Action
    End Class

    ''' <summary>
    ''' 开始一个动画。
    ''' </summary>
    Public Sub AniStart(Ani As AniData, Optional Name As String = "", Optional RefreshTime As Boolean = False)
        AniStart({Ani}, Name, RefreshTime)
    End Sub

    ''' <summary>
    ''' 同时开始一组动画。同一属性上正在进行的动画由 WPF 直接替换，所以 Name 与 RefreshTime 只作说明。
    ''' </summary>
    Public Sub AniStart(Anis As IEnumerable(Of AniData), Optional Name As String = "", Optional RefreshTime As Boolean = False)
        ' Starts each animation in order on the calling thread; all begin at once, apart from
        ' their own Delay.
        For Each Ani In Anis
            Ani.Start()
        Next
    End Sub

    ''' <summary>
    ''' 把 Obj 的某个属性在 Time 毫秒内变为 Value；结束后该值保留为属性本身的值，之后仍可直接修改。
    ''' </summary>
    Private Sub AniDouble(Obj As DependencyObject, Prop As DependencyProperty, Value As Double, Time As Integer, Delay As Integer, Ease As IEasingFunction)
        ' FillBehavior.Stop releases the property when the animation ends; the Completed handler
        ' then stores Value as a local value, so the end state sticks and later direct sets are
        ' not overridden by a held animation.
        Dim Ani As New DoubleAnimation(Value, TimeSpan.FromMilliseconds(Time)) With {
            .BeginTime = TimeSpan.FromMilliseconds(Delay), .EasingFunction = Ease, .FillBehavior = FillBehavior.Stop}
        AddHandler Ani.Completed, Sub() Obj.SetValue(Prop, Value)
        ' BeginAnimation replaces any animation already running on this property; the cast fails
        ' for objects that are not IAnimatable.
        CType(Obj, IAnimatable).BeginAnimation(Prop, Ani)
    End Sub

    ''' <summary>
    ''' 透明度变为 Value。
    ''' </summary>
    ''' <param name="After">是否等之前的动画结束再开始；这一版的动画组都同时开始，调用处均为 False。</param>
    Public Function AaOpacity(Obj As UIElement, Value As Double, Time As Integer, Delay As Integer, Optional Ease As IEasingFunction = Nothing, Optional After As Boolean = False) As AniData
        ' An Ease of Nothing gives linear timing; After is accepted but unused.
        Return New AniData With {.Start = Sub() AniDouble(Obj, UIElement.OpacityProperty, Value, Time, Delay, Ease)}
    End Function

    ''' <summary>
    ''' 缩放变为 Value（横纵相同）。Obj 的 RenderTransform 不是可修改的 ScaleTransform 时换成一个不缩放的 ScaleTransform。
    ''' </summary>
    Public Function AaScaleTransform(Obj As UIElement, Value As Double, Time As Integer, Delay As Integer) As AniData
        Return New AniData With {.Start = Sub()
                                              ' The transform is looked up when the animation
                                              ' starts, not when AaScaleTransform is called.
                                              Dim Transform = TryCast(Obj.RenderTransform, ScaleTransform)
                                              ' A frozen transform cannot be animated; any
                                              ' RenderTransform that is not a ScaleTransform is
                                              ' also replaced and lost.
                                              If Transform Is Nothing OrElse Transform.IsFrozen Then
                                                  Transform = New ScaleTransform(1, 1)
                                                  Obj.RenderTransform = Transform
                                              End If
                                              ' Both axes get the same target, so 0.95 shrinks the
                                              ' element uniformly to 95%.
                                              AniDouble(Transform, ScaleTransform.ScaleXProperty, Value, Time, Delay, Nothing)
                                              AniDouble(Transform, ScaleTransform.ScaleYProperty, Value, Time, Delay, Nothing)
                                          End Sub}
    End Function

End Module
End Namespace
