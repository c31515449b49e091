' Stand-in for Office's shared library (Microsoft.Office.Core): only the ribbon interfaces and the
' language settings that the add-in calls. The host program implements IRibbonUI and IRibbonControl.
Namespace Microsoft.Office.Core

    Public Interface IRibbonExtensibility
        Function GetCustomUI(ByVal RibbonID As String) As String
    End Interface

    Public Interface IRibbonUI
        Sub Invalidate()
    End Interface

    Public Interface IRibbonControl
        ReadOnly Property Id As String
    End Interface

    Public Enum MsoAppLanguageID
        msoLanguageIDUI = 2
    End Enum

    Public Class LanguageSettings
        ''' <summary>Office's UI language is the current UI culture's LCID (1033 English, 1040 Italian).</summary>
        Public ReadOnly Property LanguageID(ByVal Id As MsoAppLanguageID) As Integer
            Get
                Return Globalization.CultureInfo.CurrentUICulture.LCID
            End Get
        End Property
    End Class

End Namespace
