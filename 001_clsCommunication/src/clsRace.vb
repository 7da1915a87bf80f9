''' <summary>
''' Holds a character's race as two enum values, a race name and a home planet, behind plain get/set
''' properties with no validation; both start at each enum's first member.
''' </summary>
Public Class clsRace
    Dim rName As RaceName
    Dim rHomePlanet As RacePlanet


    Public Property Name() As RaceName
        Get
            Return rName
        End Get
        Set(Value As RaceName)
            rName = Value
        End Set
    End Property
    Public Property HomePlanet() As RacePlanet
        Get
            Return rHomePlanet
        End Get
        Set(Value As RacePlanet)
            rHomePlanet = Value
        End Set
    End Property


    Public Enum RaceName
        Human
        Saiyan
        Namekian
        Majin
        Icerian
    End Enum
    Public Enum RacePlanet
        Earth
        Vegeta
        Namek
        Unknown
        Iceria
    End Enum
End Class
