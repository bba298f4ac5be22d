' Declares GlobalVariables as a class with no members.
Imports NLog

Public Class GlobalVariables


End Class
