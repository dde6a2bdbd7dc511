' Declares three public enums for where and how an installation is placed. Each member has an
' explicit number, so converted or stored integers always map to the same member.
Imports System.Reflection

<Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Enum eContInstSuParete
    Parete_Radiatore = 0
    Parete_Adiacente = 1
    ''' <summary>
    ''' None is 9 rather than 2, so it cannot be reached by counting on from the wall members.
    ''' </summary>
    None = 9
End Enum

<Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Enum eContInstallAdapter
    Diretto_su_Radiatore = 0
    Su_Parete_Radiatore_aSinistra = 1
    Su_Parete_Radiatore_aDestra = 2
    Su_Parete_Adiacente_aSinistra = 3
    Su_Parete_Adiacente_aDestra = 4
End Enum

<Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Enum eContInstallazione
    Diretto_su_Radiatore = 0
    Su_Parete = 1
End Enum
