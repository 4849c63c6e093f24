Imports LORVARA.Core.App.Configuration

Namespace LORVARA
''' <summary>
''' 带 Setup 的控件（MyTextBox、MyComboBox）与设置之间的读取与重置。
''' 用户修改这些控件时，控件自己写入设置，见 MyTextBox 与 MyComboBox。
''' </summary>
Public Module SettingService

    ''' <summary>
    ''' 把设置读进 Root 之下所有带 Setup 的控件。
    ''' </summary>
    Public Sub RefreshSettings(Root As DependencyObject)
        ' The counter is raised for the whole load and lowered in Finally. It returns to its
        ' earlier value even if reading a setting throws, and nested calls stay balanced.
        AniControlEnabled += 1
        Try
            For Each Control In SetupControls(Root)
                If TypeOf Control Is MyTextBox Then
                    Dim Box = CType(Control, MyTextBox)
                    ' A text box receives the stored value through CStr, while a combo box gets
                    ' the raw value through SelectValue.
                    Box.Text = CStr(Settings.Get(Box.Setup))
                ElseIf TypeOf Control Is MyComboBox Then
                    Dim Combo = CType(Control, MyComboBox)
                    Combo.SelectValue(Settings.Get(Combo.Setup))
                End If
            Next
        Finally
            AniControlEnabled -= 1
        End Try
    End Sub

    ''' <summary>
    ''' 把 Root 之下所有带 Setup 的控件对应的设置恢复为默认值，并重新读入控件。
    ''' </summary>
    Public Sub ResetSettings(Root As DependencyObject)
        For Each Control In SetupControls(Root)
            ' SetupControls yields only MyTextBox and MyComboBox, so anything that is not a text
            ' box here is a combo box.
            Dim Key As String = If(TypeOf Control Is MyTextBox, CType(Control, MyTextBox).Setup, CType(Control, MyComboBox).Setup)
            Dim Item As ConfigItem = Nothing
            ' Keys the config service does not know are skipped and keep their current value.
            If ConfigService.TryGetConfigItemNoType(Key, Item) Then ConfigService.TrySetValue(Key, Item.DefaultValue)
        Next
        ' The controls are reloaded afterward so they show the defaults just written.
        RefreshSettings(Root)
    End Sub

    ''' <summary>
    ''' Root 之下（逻辑树）所有 Setup 不为空的 MyTextBox 与 MyComboBox。
    ''' </summary>
    Private Iterator Function SetupControls(Root As DependencyObject) As IEnumerable(Of FrameworkElement)
        ' OfType drops logical children that are not DependencyObjects, such as plain strings.
        For Each Child In LogicalTreeHelper.GetChildren(Root).OfType(Of DependencyObject)()
            ' A matching control is yielded without searching inside it. A Setup of Nothing
            ' compares equal to "" in VB, so such a control is searched into like any container.
            If (TypeOf Child Is MyTextBox AndAlso CType(Child, MyTextBox).Setup <> "") OrElse
               (TypeOf Child Is MyComboBox AndAlso CType(Child, MyComboBox).Setup <> "") Then
                Yield CType(Child, FrameworkElement)
            Else
                For Each Control In SetupControls(Child)
                    Yield Control
                Next
            End If
        Next
    End Function

End Module
End Namespace
