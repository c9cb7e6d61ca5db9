Option Strict Off
Option Explicit On

Imports SolidEdgeFramework_VALRETIA

''' <summary>
''' Keeps the dialog either docked as a child of the Solid Edge main window or floating on the
''' screen, and remembers how far a docked dialog ended up from the position that was asked for.
''' </summary>
Friend Class DialogPosition

    Public Const FORM_DEF_X As Integer = 10     ' slozka Common
    Public Const FORM_DEF_Y As Integer = 120    ' slozka Common



    ' Dialogove okno muze byt child okna SE nebo muze plavat jako samostatne okno
    Private Declare Auto Function SetParent Lib "user32.dll" (ByVal hWndChild As Integer,
                                                              ByVal hWndNewParent As Integer) As Integer

    Private Declare Function GetWindowRect Lib "user32.dll" (ByVal hwnd As Integer, ByRef lpRect As RECT) As Integer
    Structure RECT
        Dim Left As Integer
        Dim Top As Integer
        Dim Right As Integer
        Dim Bottom As Integer
    End Structure

    'delta se pouziva pokud dialog je child okna parent
    Private Shared TopDelta As Integer
    Private Shared LeftDelta As Integer

    ''' <summary>
    ''' FrmLeft and FrmTop are read and written back. When floating they are screen coordinates.
    ''' When docked they are relative to the Solid Edge window. With Change the current form
    ''' position is taken as the new one. Without Change the stored values are checked and applied.
    ''' </summary>
    Public Shared Sub SetFormMode(ByRef ThisForm As System.Windows.Forms.Form, ByVal SEAppl As Application, ByVal Change As Boolean,
                                  ByVal FrmFloating As Boolean, ByRef FrmLeft As Integer, ByRef FrmTop As Integer)

        ' Formular muze byt jako statny dialog (pak se posouva spolu s oknem SE)
        ' nebo muze byt jako plavajici okno volne pohybujici se po obrazovce
        ' Toto se definuje FrmFloating=True plavajici
        ' Def poloha musi byt myslena ve vztahu k SE oknu hlavnimu (napr 20,80)
        ' nebo plavajici obrazovce (napr 10,120)

        ' Pokud je okno plavajici, pouzije se Frm left a top, pokud jsou 0, pouzije se def poloha
        ' pokud je dialog statny, pouzije se hodnota z profilu, pokud je 0, pouzije se def poloha

        ' pokud se pochybujici okno rozmistuje do profilu to same Frmleft a top
        ' pokud se statne okno rozmistuje do profilu, tak FrmLeft a FrmTop je odchylka od puvodni polohy dialogu


        If FrmFloating Then
            ' Dialgove okno plave po obrazovce
            If Change Then
                FrmLeft = ThisForm.Left
                FrmTop = ThisForm.Top
            End If

            ' Handle 0 detaches the form from the Solid Edge window, so Top and Left are screen
            ' coordinates again.
            SetParent(ThisForm.Handle, 0)
            GetFormScreenPosition(FrmLeft, FrmTop)

            ' A position of 0,0 means "not set", so a form placed exactly at 0,0 also gets the
            ' default position.
            If FrmLeft = 0 And FrmTop = 0 Then
                FrmLeft = DialogPosition.FORM_DEF_X
                FrmTop = DialogPosition.FORM_DEF_Y
            End If

            ThisForm.Top = FrmTop
            ThisForm.Left = FrmLeft

        Else
            ' Statne dialogove okno
            If Not SEAppl Is Nothing Then
                If Change Then
                    FrmLeft = ThisForm.Left
                    FrmTop = ThisForm.Top
                End If
                ' After reparenting, Top and Left are measured against the Solid Edge window and
                ' not the screen.
                SetParent(ThisForm.Handle, SEAppl.hWnd)


                If Not Change Then
                    GetFormAppPosition(SEAppl, FrmLeft, FrmTop)
                    If FrmLeft = 0 And FrmTop = 0 Then
                        FrmLeft = DialogPosition.FORM_DEF_X
                        FrmTop = DialogPosition.FORM_DEF_Y
                    End If
                End If

                ThisForm.Top = FrmTop
                ThisForm.Left = FrmLeft

                ' pokud je statny, tak kolik se odchyluje od def polohy
                TopDelta = FrmTop - ThisForm.Top
                LeftDelta = FrmLeft - ThisForm.Left

                If Change Then
                    ' pokud se to da jako statne a zaroven se meni pozice - tahem
                    ' ulozi se nova pozice
                    Dim t As Integer = FrmTop + TopDelta
                    Dim L As Integer = FrmLeft + LeftDelta

                    ' Checked against the Solid Edge window, so a drag that left the window falls
                    ' back to the default.
                    GetFormAppPosition(SEAppl, L, t)
                    If L = 0 And t = 0 Then
                        L = DialogPosition.FORM_DEF_X
                        t = DialogPosition.FORM_DEF_Y
                    End If

                    ThisForm.Top = t
                    ThisForm.Left = L
                    FrmLeft = ThisForm.Left
                    FrmTop = ThisForm.Top
                End If

            End If
        End If
    End Sub


    Public Shared Sub RemoveFormFromParent(ByRef ThisForm As System.Windows.Forms.Form)
        If Not ThisForm Is Nothing Then
            SetParent(ThisForm.Handle, 0)
        End If
    End Sub

    ''' <summary>
    ''' A docked position is saved with the deltas added, so reloading it through SetFormMode gives
    ''' the same place.
    ''' </summary>
    Public Shared Sub GetCurrentLocation(ByRef ThisForm As System.Windows.Forms.Form, ByVal FrmFloating As Boolean,
                                          ByRef FrmLeft As Integer, ByRef FrmTop As Integer)

        ' pokud je plavajici, tak puvodni poloha z profilu
        ' Pokud je statne, tak se uklada config jako puvodni poloha z profilu + odchylky posunutim
        If FrmFloating Then
            FrmTop = ThisForm.Top
            FrmLeft = ThisForm.Left
        Else
            FrmTop = ThisForm.Top + TopDelta
            FrmLeft = ThisForm.Left + LeftDelta
        End If
    End Sub
    ' vraci rect vrani parenta
    Public Shared Function GetWindowRectangle(ByVal WinHandle As Integer) As System.Drawing.Rectangle
        Dim r As RECT
        ' On failure an empty rectangle is returned, and callers treat its zero size as "no
        ' window".
        If GetWindowRect(WinHandle, r) = 0 Then Return Nothing
        ' Converts edges to a size, e.g. Left 100 and Right 1462 give Width 1362.
        Return New System.Drawing.Rectangle(r.Left, r.Top, r.Right - r.Left, r.Bottom - r.Top)
    End Function

    ''' <summary>
    ''' Only the top-left corner is tested, so the rest of the form may still be off screen. Zeros
    ''' tell the caller to use the default.
    ''' </summary>
    Private Shared Sub GetFormScreenPosition(ByRef xPos As Integer, ByRef yPos As Integer)
        ' zajisti, aby posizce formulare byla viditelna
        Dim pPoint As New System.Drawing.Point(xPos, yPos)
        Dim bIsOnScreen As Boolean = False
        ' Loop through each screen and see if the form Is on any of them.
        For Each s As System.Windows.Forms.Screen In System.Windows.Forms.Screen.AllScreens
            If s.Bounds.Contains(pPoint) Then bIsOnScreen = True
        Next
        ' Pokud neni ani na jednoe  obrazovce
        If bIsOnScreen = False Then
            xPos = 0
            yPos = 0
        End If
    End Sub

    ' pokud je form in place pak pozice je v ramci solid edge okna
    Private Shared Sub GetFormAppPosition(ByRef oApp As Application, ByRef xPos As Integer, ByRef yPos As Integer)

        Dim RectApp As System.Drawing.Rectangle = GetWindowRectangle(oApp.hWnd)
        ' Example: xPos 10, yPos 120 with the window at 100,50 gives the point 114,235.
        Dim pPoint As System.Drawing.Point = New System.Drawing.Point(xPos + 4 + RectApp.Left, yPos + 65 + RectApp.Top)
        ' oKno cele 1362, 1006
        ' posizce noveho dialogu je odmerena ve vztahu k hornimu levemu rohu
        'pozice 4, 65, nejspis podle syst tool baru
        ' výskyt situace, že posunutí je takové, že zaklad formu je pod obrazovkou, má za následek
        ' situaci, kde bok, se kterym se pocita je nalevo od prostoru app
        ' pokud je mensi o 10. 

        If RectApp.Width = 0 And RectApp.Height = 0 Then
            xPos = 0
            yPos = 0
        Else
            ' poloha musi byt mensi o 10 nez SE okno
            If RectApp.Width > 10 Then RectApp.Width = RectApp.Width - 10
            If RectApp.Height > 10 Then RectApp.Height = RectApp.Height - 10

            If RectApp.Contains(pPoint) Then
            Else
                xPos = 0
                yPos = 0
            End If
        End If
        RectApp = Nothing
        pPoint = Nothing
    End Sub

End Class
