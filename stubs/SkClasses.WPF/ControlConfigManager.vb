' Stand-in for the maker's SkClasses.WPF Gakusyu (学修ファイル) classes: only the members HK.Client calls.

Namespace Global.SkClasses.WPF.Gakusyu

    ''' <summary>学修ファイルの1項目: 画面・キー・コントロール・プロパティごとの値</summary>
    Public Class ControlPropertyConfig
        Public Property WindowName As String
        Public Property Key As String
        Public Property ControlName As String
        Public Property PropertyName As String
        Public Property Value As String
    End Class

    ''' <summary>画面名とキーごとの学修ファイル(フォルダ\画面名キー.xml)</summary>
    Public Class ControlConfigManager

        Public Property configsorce As New List(Of ControlPropertyConfig)

        Private Shared ReadOnly Serializer As New Xml.Serialization.XmlSerializer(GetType(List(Of ControlPropertyConfig)))

        Private Shared Function FilePath(htName As String, key As String, folder As String, subName As String) As String
            Return IO.Path.Combine(folder, htName & key & subName & ".xml")
        End Function

        Private Shared Function ReadFile(htName As String, key As String, folder As String, subName As String) As List(Of ControlPropertyConfig)
            Dim path = FilePath(htName, key, folder, subName)
            If Not IO.File.Exists(path) Then Return New List(Of ControlPropertyConfig)
            Using stream = IO.File.OpenRead(path)
                Return DirectCast(Serializer.Deserialize(stream), List(Of ControlPropertyConfig))
            End Using
        End Function

        ' 保存してあるプロパティ
        Private Shared Function StoredProperties(control As FrameworkElement) As String()
            If TypeOf control Is Window Then Return {"Left", "Top", "Width", "Height"}
            If TypeOf control Is Primitives.ToggleButton Then Return {"IsChecked"}
            Return {}
        End Function

        Private Shared Function ControlName(control As FrameworkElement) As String
            Return If(String.IsNullOrEmpty(control.Name), control.GetType.Name, control.Name)
        End Function

        Private Function Find(htName As String, key As String, controlName As String, propertyName As String) As ControlPropertyConfig
            Return configsorce.FirstOrDefault(Function(c) c.WindowName = htName AndAlso c.Key = key AndAlso c.ControlName = controlName AndAlso c.PropertyName = propertyName)
        End Function

        ''' <summary>保存してある値(無ければ空)を返す</summary>
        Public Function GetDefaultConfig(htName As String, key As String, folder As String, subName As String) As List(Of ControlPropertyConfig)
            Return ReadFile(htName, key, folder, subName)
        End Function

        ''' <summary>コントロールの今の値を加える</summary>
        Public Sub ConfigAdd(htName As String, key As String, control As FrameworkElement)
            ConfigUpdate(htName, key, control)
        End Sub

        ''' <summary>保存してある値を読み込む</summary>
        Public Sub Load(htName As String, key As String, folder As String, subName As String)
            For Each c In ReadFile(htName, key, folder, subName)
                SetConfigDataValue(htName, key, c.ControlName, c.PropertyName, c.Value)
            Next
        End Sub

        ''' <summary>値をコントロールに戻す</summary>
        Public Sub ControlPropertySet(htName As String, key As String, control As FrameworkElement)
            For Each name In StoredProperties(control)
                Dim c = Find(htName, key, ControlName(control), name)
                If c Is Nothing Then Continue For
                Dim p = control.GetType.GetProperty(name)
                p.SetValue(control, ComponentModel.TypeDescriptor.GetConverter(p.PropertyType).ConvertFromInvariantString(c.Value))
            Next
        End Sub

        ''' <summary>コントロールの値を取る</summary>
        Public Sub ConfigUpdate(htName As String, key As String, control As FrameworkElement)
            For Each name In StoredProperties(control)
                Dim value = control.GetType.GetProperty(name).GetValue(control)
                SetConfigDataValue(htName, key, ControlName(control), name, Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))
            Next
        End Sub

        Public Function GetConfigDataValue(htName As String, key As String, controlName As String, propertyName As String, defaultValue As String) As String
            Dim c = Find(htName, key, controlName, propertyName)
            Return If(c Is Nothing, defaultValue, c.Value)
        End Function

        Public Sub SetConfigDataValue(htName As String, key As String, controlName As String, propertyName As String, value As String)
            If configsorce Is Nothing Then configsorce = New List(Of ControlPropertyConfig)
            Dim c = Find(htName, key, controlName, propertyName)
            If c Is Nothing Then
                c = New ControlPropertyConfig With {.WindowName = htName, .Key = key, .ControlName = controlName, .PropertyName = propertyName}
                configsorce.Add(c)
            End If
            c.Value = value
        End Sub

        ''' <summary>この画面の値を学修ファイルに書く</summary>
        Public Sub SaveAfterLoad(htName As String, key As String, folder As String)
            IO.Directory.CreateDirectory(folder)
            Using stream = IO.File.Create(FilePath(htName, key, folder, ""))
                Serializer.Serialize(stream, configsorce.Where(Function(c) c.WindowName = htName AndAlso c.Key = key).ToList)
            End Using
        End Sub

    End Class

End Namespace
