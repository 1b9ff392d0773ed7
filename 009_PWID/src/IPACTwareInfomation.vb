' Declares read-only name, description and company information, with icons from System.Drawing.
Imports System.Drawing

Public Interface IPACTwareInfomation

  ReadOnly Property Name() As String
  ReadOnly Property Description() As String
  ReadOnly Property Icon() As Icon
  ReadOnly Property Company() As String
  ReadOnly Property CompanyIcon() As Icon

End Interface
