''' <summary>
''' Numbers the kinds of kernel objects from 0 to 11, with ID_OTHERS as 0.
''' </summary>
Public Enum PACTwareEnumObjectTyp
    ID_OTHERS = 0
    ID_PWBO = 1
    ID_PWPO = 2
    ID_PWDB = 3
    ID_PWUA = 4
    ID_PWADDIN = 5
    ID_PWDO = 6
    ID_PWPROJECTNODE = 7
    ID_PWCATALOGUENODE = 8
    ID_PWUSERINTERFACE = 9
    ID_PWWINDOW = 10
    ID_PLANTVIEWNODE = 11
End Enum
