' Interface for creating child forms, so callers get forms through this contract instead of
' constructing them directly; two forms get dedicated methods that pass their starting values.
Option Strict On
Option Explicit On
Option Infer On

Imports System.Windows.Forms

Imports TordeNia


Namespace ObmeRen
Public Interface ISubWinFormFactory
    ''' <summary>
    ''' Returns a new form of type T; the other members cover forms whose constructors take
    ''' arguments.
    ''' </summary>
    Function Create(Of T As Form)() As T

    Function CreateSccmAppCategorySelector(target As String,
                                           selectedAdminCategories As List(Of String),
                                           selectedUserCategories As List(Of String)) As FrmSccmAppCategorySelector

    Function CreateWsusOptionsForm(enabledProducts As List(Of Product), enableResign As Boolean, timestampUrl As String) As FrmWsusOptions
End Interface
End Namespace
