Imports KuuBus
Imports KuuBus.Advertising
Imports Windows.Foundation
Imports Windows.Phone.UI.Input
Imports Windows.System
Imports Windows.UI.Core
Imports Windows.UI.Popups
Imports Windows.UI.ViewManagement
Imports Windows.UI.Xaml
Imports Windows.UI.Xaml.Controls
Imports Windows.UI.Xaml.Media
Imports Windows.UI.Xaml.Media.Imaging
Imports Windows.UI.Xaml.Navigation

''' <summary>
''' Navigates the current window's root frame to BmobForm1; the window content must already be a
''' Frame, otherwise the CType cast fails.
''' </summary>
Public Module BmobForm
    Public Sub show()
        Dim rootFrame As Frame = CType(Window.Current.Content, Frame)
        rootFrame.Navigate(GetType(BmobForm1))
    End Sub
End Module
