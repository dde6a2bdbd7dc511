#Region "DEFINIZIONE CONSTANTI-GLOBALI"
''' <summary>
''' Lista che rappresenta il tipo di montaggio Testina
''' </summary>
''' <remarks></remarks>
<System.Reflection.ObfuscationAttribute(Exclude:=True, ApplyToMembers:=True)>
Public Enum eMontaggioTestAdapter
    ''' <summary>
    ''' The first three members match eMontaggioTestina by name and value (0 to 2); from 3 on, the
    ''' same number means a different mounting in the two lists.
    ''' </summary>
    Con_volantino_manuale           ' adattatore alzatesta
    Diretto_su_radiatore
    Diretto_su_radiatore_RINFORZATO ' adattatore alzatesta rinforzato a molla
    Sensore_PareteRadiat_LatoValvSI
    Sensore_PareteRadiat_LatoValvNO
    Sensore_PareteAdiac_LatoValvSI
    Sensore_PareteAdiac_LatoValvNO
    Comando_PareteRadiat_LatoValvSI
    Comando_PareteRadiat_LatoValvNO
    Comando_PareteAdiac_LatoValvSI
    Comando_PareteAdiac_LatoValvNO
End Enum
''' <summary>
''' Lista che rappresenta il tipo di montaggio Testina
''' </summary>
''' <remarks></remarks>
<System.Reflection.ObfuscationAttribute(Exclude:=True, ApplyToMembers:=True)>
Public Enum eMontaggioTestina
    Con_volantino_manuale           ' adattatore alzatesta
    Diretto_su_radiatore
    Diretto_su_radiatore_RINFORZATO ' adattatore alzatesta rinforzato a molla
    Con_sensore_a_distanza          ' da Cavo
    Con_comando_a_distanza          ' da parete
End Enum
''' <summary>
''' Lista che individua la posizione DX/SX
''' </summary>
''' <remarks></remarks>
<System.Reflection.ObfuscationAttribute(Exclude:=True, ApplyToMembers:=True)>
Public Enum ePosizioneSxDx
    Sinistra
    Destra
    ''' <summary>
    ''' None is 9, not 2, so the sides keep 0 and 1; an unset field defaults to Sinistra, not None.
    ''' </summary>
    None = 9
End Enum

<System.Reflection.ObfuscationAttribute(Exclude:=True, ApplyToMembers:=True)>
Public Enum eTipologiaRadiatoreUNI10200
    ''' <summary>
    ''' Nessuna is -1, so an unset field (0) reads as Personalizzata; the standard types run 1 to 14
    ''' in declaration order.
    ''' </summary>
    Nessuna = -1
    Personalizzata = 0
    Ghisa_ColonnePiccole_Mozzo50mm
    Ghisa_ColonnePiccole_Mozzo55mm
    Ghisa_ColonneGrandi_Mozzo55mm
    Ghisa_ColonneGrandi_Mozzo60mm
    GhisaAcciaio_ColonneUnite
    PiastreGhisa_ColonneLisce
    PiastreGhisa_ColonneAlettate
    Alluminio_MoltoAlettato
    Alluminio_MediamenteAlettato
    Alluminio_PocoAlettato
    Acciaio_PiastraSenzaAlettatura
    Acciaio_AlettaturaPosteriore
    Acciaio_AlettaturaFraRanghi
    TuboNudo_VerticaleOrizzontale
End Enum
<System.Reflection.ObfuscationAttribute(Exclude:=True, ApplyToMembers:=True)>
Public Enum eTipoCalcPotenza
    UNI_10200
    UNI_EN_442
End Enum
''' <summary>
''' Lista che rappresenta la tipologia di Valvola detentrice
''' </summary>
''' <remarks></remarks>
<System.Reflection.ObfuscationAttribute(Exclude:=True, ApplyToMembers:=True)>
Public Enum eTipologiaValvDeten
    Dritta                  ' diritta ( la connessione idraulica è sulla linea del radiatore)
    A_squadra               ' a squadra o ad angolo
    Doppia_squadra
End Enum
<System.Reflection.ObfuscationAttribute(Exclude:=True, ApplyToMembers:=True)>
Public Enum eMaterialeTubo
    Ferro
    Rame
    Materiale_Plastico
End Enum
<System.Reflection.ObfuscationAttribute(Exclude:=True, ApplyToMembers:=True)>
Public Enum eDiamTubo
    ''' <summary>
    ''' None is 0, so an unset diameter shows " -"; doubled quotes in the other labels give one inch
    ''' sign.
    ''' </summary>
    <DescrENum(" -")>
    None
    <DescrENum(" 3/8 """)>
    INCH_3_8
    <DescrENum(" 1/2 """)>
    INCH_1_2
    <DescrENum(" 3/4 """)>
    INCH_3_4
    <DescrENum("  1 """)>
    INCH_1_1
    <DescrENum("10 mm")>
    MILL_10
    <DescrENum("12 mm")>
    MILL_12
    <DescrENum("14 mm")>
    MILL_14
    <DescrENum("16 mm")>
    MILL_16
    <DescrENum("18 mm")>
    MILL_18
End Enum

''' <summary>
''' Definisce la lettura dei valori di consumo da Locale o da Radio oppure da locale con check-number
''' </summary>
''' <remarks></remarks>
<System.Reflection.ObfuscationAttribute(Exclude:=True, ApplyToMembers:=True)>
Public Enum eContTipoLettura
    ''' <summary>
    ''' Values follow declaration order, so an unset field reads as Via_Radio.
    ''' </summary>
    Via_Radio
    Locale
    Locale_con_Check_number
End Enum

<System.Reflection.ObfuscationAttribute(Exclude:=True, ApplyToMembers:=True)>
Public Enum eContSensoriTemperatura
    Solo_Radiatori
    Radiatori_e_Ambiente
End Enum

#End Region
