Option Strict On

Imports System
Imports System.Reflection

Public Module AssemblyInfoAccessor
    Public Function GetTitle() As String
        ' Using this module's own type picks the assembly that holds this code, not whichever
        ' assembly is calling it.
        Dim thisAssembly As Assembly = GetType(AssemblyInfoAccessor).Assembly
        ' Serves as the result if the assembly declares no title attribute.
        Dim title As String = My.Application.Info.Title
        If Attribute.IsDefined(thisAssembly, GetType(AssemblyTitleAttribute)) Then
            Dim attr = Attribute.GetCustomAttribute(thisAssembly, GetType(AssemblyTitleAttribute))
            Dim titleAttr = TryCast(attr, AssemblyTitleAttribute)
            ' TryCast yields Nothing when the attribute is of another type, so the fallback is
            ' kept unless a real AssemblyTitleAttribute was returned.
            If attr IsNot Nothing And titleAttr IsNot Nothing Then
                title = titleAttr.Title
            End If
        End If
        Return title
    End Function

    Public Function GetProductName() As String
        Dim thisAssembly As Assembly = GetType(AssemblyInfoAccessor).Assembly
        Dim productName As String = My.Application.Info.ProductName
        ' Same fallback-then-override steps as GetTitle, applied to the product attribute.
        If Attribute.IsDefined(thisAssembly, GetType(AssemblyProductAttribute)) Then
            Dim attr = Attribute.GetCustomAttribute(thisAssembly, GetType(AssemblyProductAttribute))
            Dim pAttr = TryCast(attr, AssemblyProductAttribute)
            If attr IsNot Nothing And pAttr IsNot Nothing Then
                productName = pAttr.Product
            End If
        End If
        Return productName
    End Function

    Public Function GetVersion() As String
        Dim thisAssembly As Assembly = GetType(AssemblyInfoAccessor).Assembly
        Return thisAssembly.GetName().Version.ToString()
    End Function

    Public Function GetCopyright() As String
        Dim thisAssembly As Assembly = GetType(AssemblyInfoAccessor).Assembly
        Dim copyright As String = My.Application.Info.Copyright
        If Attribute.IsDefined(thisAssembly, GetType(AssemblyCopyrightAttribute)) Then
            Dim attr = Attribute.GetCustomAttribute(thisAssembly, GetType(AssemblyCopyrightAttribute))
            Dim cAttr = TryCast(attr, AssemblyCopyrightAttribute)
            If attr IsNot Nothing And cAttr IsNot Nothing Then
                copyright = cAttr.Copyright
            End If
        End If
        Return copyright
    End Function

    Public Function GetDescription() As String
        Dim thisAssembly As Assembly = GetType(AssemblyInfoAccessor).Assembly
        Dim description As String = My.Application.Info.Description
        ' Same override steps, applied to the description attribute.
        If Attribute.IsDefined(thisAssembly, GetType(AssemblyDescriptionAttribute)) Then
            Dim attr = Attribute.GetCustomAttribute(thisAssembly, GetType(AssemblyDescriptionAttribute))
            Dim dAttr = TryCast(attr, AssemblyDescriptionAttribute)
            If attr IsNot Nothing And dAttr IsNot Nothing Then
                description = dAttr.Description
            End If
        End If
        Return description
    End Function

    Public Function GetCompanyName() As String
        Dim thisAssembly As Assembly = GetType(AssemblyInfoAccessor).Assembly
        Dim companyName As String = My.Application.Info.CompanyName
        ' Same override steps, applied to the company attribute.
        If Attribute.IsDefined(thisAssembly, GetType(AssemblyCompanyAttribute)) Then
            Dim attr = Attribute.GetCustomAttribute(thisAssembly, GetType(AssemblyCompanyAttribute))
            Dim cAttr = TryCast(attr, AssemblyCompanyAttribute)
            If attr IsNot Nothing And cAttr IsNot Nothing Then
                companyName = cAttr.Company
            End If
        End If
        Return companyName
    End Function

    Public Function GetAssemblyName() As String
        Dim thisAssembly As Assembly = GetType(AssemblyInfoAccessor).Assembly
        ' FullName holds the simple name plus version, culture and public key token in one string.
        Return thisAssembly.FullName
    End Function
End Module
