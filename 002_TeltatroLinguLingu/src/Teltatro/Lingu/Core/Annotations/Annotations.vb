Imports Teltatro.Lingu.Lingu
'Disable VB warnings only because JetBrains Annotations uses the .NET naming conventions for all the things.
#Disable Warning IDE1006  ' Naming Styles
Namespace Global.Teltatro.Lingu.Core.Annotations
''' <summary>
''' Should be used on attributes and causes ReSharper
''' to not mark symbols marked with such attributes
''' as redundant/unused.
''' </summary>
<AttributeUsage(AttributeTargets.Class, _
    AllowMultiple:=false, _
    Inherited:=true)> Public NotInheritable Class MeansImplicitUseAttribute
        Inherits System.Attribute

    ''' <summary>
    ''' Initializes the <see cref="MeansImplicitUseAttribute"/> instance.
    ''' </summary>
    Public Sub New()
        ' Defaults to kind Access Or Assign Or InstantiatedWithFixedConstructorSignature (1 Or 2
        ' Or 4 = 7) and target Itself (1).
        Me.New(ImplicitUseKindFlags.Default, ImplicitUseTargetFlags.Default)
    End Sub

    ''' <summary>
    ''' Initializes the <see cref="MeansImplicitUseAttribute"/> instance 
    ''' with the specified use kind.
    ''' </summary>
    Public Sub New(ByVal useKindFlags As ImplicitUseKindFlags)
        ' Passing only a kind keeps the target at Itself.
        Me.New(useKindFlags, ImplicitUseTargetFlags.Default)
    End Sub

    ''' <summary>
    ''' Initializes the <see cref="MeansImplicitUseAttribute"/> instance
    ''' with the specified target.
    ''' </summary>
    Public Sub New(ByVal targetFlags As ImplicitUseTargetFlags)
        ' Passing only a target keeps the kind at the combined default of 7.
        Me.New(ImplicitUseKindFlags.Default, targetFlags)
    End Sub

    ''' <summary>
    ''' All other constructors chain here. The flags have private setters and are set only in the
    ''' constructor, so an applied attribute's values never change afterwards.
    ''' </summary>
    Public Sub New(ByVal useKindFlags As ImplicitUseKindFlags, ByVal targetFlags As ImplicitUseTargetFlags)
        Me.UseKindFlags = useKindFlags
        Me.TargetFlags = targetFlags
    End Sub

    ''' <summary>
    ''' Gets value indicating what is meant to be used.
    ''' </summary>
    <UsedImplicitly()>
    Public Property UseKindFlags() As ImplicitUseKindFlags
        Get
            Return m_UseKindFlags
        End Get
        Private Set
            m_UseKindFlags = Value
        End Set
    End Property
    ''' <summary>
    ''' Written only by the constructor, through the private setter.
    ''' </summary>
    Private m_UseKindFlags As ImplicitUseKindFlags

    ''' <summary>
    ''' Gets value indicating what is meant to be used.
    ''' </summary>
    <UsedImplicitly()>
    Public Property TargetFlags() As ImplicitUseTargetFlags
        Get
            Return m_TargetFlags
        End Get
        Private Set
            m_TargetFlags = Value
        End Set
    End Property
    ''' <summary>
    ''' Written only by the constructor, through the private setter.
    ''' </summary>
    Private m_TargetFlags As ImplicitUseTargetFlags

End Class

''' <summary>
''' Should be used on attributes and causes ReSharper
''' to not mark symbols marked with such attributes
''' as redundant/unused.
''' </summary>
<AttributeUsage(AttributeTargets.All, _
    AllowMultiple:=false, _
    Inherited:=true)> Public NotInheritable Class UsedImplicitlyAttribute
        Inherits System.Attribute

    ''' <summary>
    ''' Initializes the <see cref="UsedImplicitlyAttribute"/> instance.
    ''' </summary>
    Public Sub New()
        ' Same defaults as MeansImplicitUseAttribute: kind 7, target Itself.
        Me.New(ImplicitUseKindFlags.Default, ImplicitUseTargetFlags.Default)
    End Sub

    ''' <summary>
    ''' Initializes the <see cref="UsedImplicitlyAttribute"/> instance 
    ''' with the specified use kind.
    ''' </summary>
    Public Sub New(ByVal useKindFlags As ImplicitUseKindFlags)
        ' Passing only a kind keeps the target at Itself.
        Me.New(useKindFlags, ImplicitUseTargetFlags.Default)
    End Sub

    ''' <summary>
    ''' Initializes the <see cref="UsedImplicitlyAttribute"/> instance
    ''' with the specified target.
    ''' </summary>
    Public Sub New(ByVal targetFlags As ImplicitUseTargetFlags)
        ' Passing only a target keeps the kind at the combined default of 7.
        Me.New(ImplicitUseKindFlags.Default, targetFlags)
    End Sub

    ''' <summary>
    ''' Every constructor ends here, and the values stay fixed after construction.
    ''' </summary>
    Public Sub New(ByVal useKindFlags As ImplicitUseKindFlags, ByVal targetFlags As ImplicitUseTargetFlags)
        Me.UseKindFlags = useKindFlags
        Me.TargetFlags = targetFlags
    End Sub

    ''' <summary>
    ''' Gets value indicating what is meant to be used.
    ''' </summary>
    Public Property UseKindFlags() As ImplicitUseKindFlags
        Get
            Return m_UseKindFlags
        End Get
        Private Set
            m_UseKindFlags = Value
        End Set
    End Property
    Private m_UseKindFlags As ImplicitUseKindFlags

    ''' <summary>
    ''' Gets value indicating what is meant to be used.
    ''' </summary>
    Public Property TargetFlags() As ImplicitUseTargetFlags
        Get
            Return m_TargetFlags
        End Get
        Private Set
            m_TargetFlags = Value
        End Set
    End Property
    Private m_TargetFlags As ImplicitUseTargetFlags

End Class

''' <summary>
''' Specify what is considered to be used implicitly 
''' when marking generic <see cref="MeansImplicitUseAttribute"/> 
''' or <see cref="UsedImplicitlyAttribute"/>.
''' </summary>
<Flags()> Public Enum ImplicitUseKindFlags
    ''' <summary>
    ''' Only entity marked with attribute considered used.
    ''' </summary>
    [Default] = Access Or Assign Or InstantiatedWithFixedConstructorSignature

    ''' <summary>
    ''' Indicates implicit access to the entity.
    ''' </summary>
    Access = 1

    ''' <summary>
    ''' Indicates implicit assignment to the entity.
    ''' </summary>
    Assign = 2

    ''' <summary>
    ''' Indicates implicit instantiation of the type with fixed constructor signature.
    ''' That means any unused constructor parameters will not be marked as unused.
    ''' </summary>
    InstantiatedWithFixedConstructorSignature = 4

    ''' <summary>
    ''' Indicates implicit instantiation of the type without using constructor.
    ''' </summary>
    InstantiatedNoFixedConstructorSignature = 8
End Enum

''' <summary>
''' Specify what is considered used implicitly when marking 
''' generic <see cref="MeansImplicitUseAttribute"/> 
''' or <see cref="UsedImplicitlyAttribute"/>.
''' </summary>
<Flags()> Public Enum ImplicitUseTargetFlags
    ''' <summary>
    ''' Only the entity marked with an attribute is considered used.
    ''' </summary>
    [Default] = Itself

    ''' <summary>
    ''' Entity marked with an attribute is already considered used.
    ''' </summary>
    Itself = 1

    ''' <summary>
    ''' Entity marked with an attribute is considered used 
    ''' when any of its member is used.
    ''' </summary>
    Members = 2

    ''' <summary>
    ''' Members of an entity marked with an attribute are
    ''' considered used as well as the entity itself.
    ''' </summary>
    WithMembers = Itself Or Members
End Enum
End Namespace
#Enable Warning IDE1006  ' Naming Styles
