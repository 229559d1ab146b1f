' Stand-in for GSaveLight, the main program that the Updater keeps current: it shows which
' version it is. Built as 1.0.0 and 2.0.0, whose bytes differ.
Module GSaveLight
    Sub Main()
        MsgBox("GSaveLight " & Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString(3), , "GSaveLight")
    End Sub
End Module
