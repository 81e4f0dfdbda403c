' Declares the enumerations that XmlSerializer uses for fixed-choice fields in the e-commerce
' service's messages. Each one is bound by XmlTypeAttribute to the service's schema namespace.
' Member names go on the wire unchanged unless an XmlEnumAttribute gives another string, which is
' needed where the schema value is not a legal identifier. For example, PG13 is written as PG-13,
' NC17 as NC-17, and Item6 as the bare value 6. New is bracketed only because it is a keyword. The
' serializer writes names, not the underlying integers, so reordering members leaves the XML
' unchanged but changes any numeric value stored elsewhere. Option Strict Off allows implicit
' narrowing conversions and late binding in this file.
Option Strict Off
Option Explicit On

Imports System

Namespace com.amazon.webservices1
    
    ''' <summary>
    ''' The namespace string must match the service schema's target namespace for values to be read
    ''' and written as this type. Every enum here repeats the same string, so a change must be made
    ''' to all of them together. Names such as WishList appear in several enums, but each enum is a
    ''' separate type with its own namespace-qualified name, so there is no clash. Deserializing a
    ''' value not listed, such as a list type the service later adds, throws instead of mapping to a
    ''' default member.
    ''' </summary>
    <System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://webservices.amazon.com/AWSECommerceService/2005-10-05")>  _
    Public Enum ListLookupRequestListType
        
        '''<remarks/>
        WishList
        
        '''<remarks/>
        Listmania
        
        '''<remarks/>
        WeddingRegistry
    End Enum
    
    '''<remarks/>
    <System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://webservices.amazon.com/AWSECommerceService/2005-10-05")>  _
    Public Enum ItemSearchRequestAvailability
        
        '''<remarks/>
        Available
    End Enum
    
    '''<remarks/>
    <System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://webservices.amazon.com/AWSECommerceService/2005-10-05")>  _
    Public Enum AudienceRating
        
        '''<remarks/>
        G
        
        '''<remarks/>
        PG
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("PG-13")>  _
        PG13
        
        '''<remarks/>
        R
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("NC-17")>  _
        NC17
        
        '''<remarks/>
        NR
        
        '''<remarks/>
        Unrated
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("6")>  _
        Item6
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("12")>  _
        Item12
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("16")>  _
        Item16
        
        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("18")>  _
        Item18
        
        '''<remarks/>
        FamilyViewing
    End Enum
    
    '''<remarks/>
    <System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://webservices.amazon.com/AWSECommerceService/2005-10-05")>  _
    Public Enum ItemLookupRequestIdType
        
        '''<remarks/>
        ASIN
        
        '''<remarks/>
        UPC
        
        '''<remarks/>
        SKU
        
        '''<remarks/>
        EAN
    End Enum
    
    '''<remarks/>
    <System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://webservices.amazon.com/AWSECommerceService/2005-10-05")>  _
    Public Enum ListSearchRequestListType
        
        '''<remarks/>
        WishList
        
        '''<remarks/>
        WeddingRegistry
        
        '''<remarks/>
        BabyRegistry
    End Enum
    
    '''<remarks/>
    <System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://webservices.amazon.com/AWSECommerceService/2005-10-05")>  _
    Public Enum Condition
        
        '''<remarks/>
        All
        
        '''<remarks/>
        [New]
        
        '''<remarks/>
        Used
        
        '''<remarks/>
        Collectible
        
        '''<remarks/>
        Refurbished
    End Enum
    
    '''<remarks/>
    <System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://webservices.amazon.com/AWSECommerceService/2005-10-05")>  _
    Public Enum CartModifyRequestItemAction
        
        '''<remarks/>
        MoveToCart
        
        '''<remarks/>
        SaveForLater
    End Enum
    
    '''<remarks/>
    <System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://webservices.amazon.com/AWSECommerceService/2005-10-05")>  _
    Public Enum HelpRequestHelpType
        
        '''<remarks/>
        Operation
        
        '''<remarks/>
        ResponseGroup
    End Enum
    
    '''<remarks/>
    <System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://webservices.amazon.com/AWSECommerceService/2005-10-05")>  _
    Public Enum ListListType
        
        '''<remarks/>
        WishList
        
        '''<remarks/>
        WeddingRegistry
        
        '''<remarks/>
        BabyRegistry
        
        '''<remarks/>
        Listmania
    End Enum
    
    '''<remarks/>
    <System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://webservices.amazon.com/AWSECommerceService/2005-10-05")>  _
    Public Enum DeliveryMethod
        
        '''<remarks/>
        Ship
        
        '''<remarks/>
        ISPU
    End Enum
    
    '''<remarks/>
    <System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://webservices.amazon.com/AWSECommerceService/2005-10-05")>  _
    Public Enum SellerListingSearchRequestShipOption
        
        '''<remarks/>
        ShipTo
        
        '''<remarks/>
        ShipFrom
    End Enum
    
    '''<remarks/>
    <System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://webservices.amazon.com/AWSECommerceService/2005-10-05")>  _
    Public Enum SellerListingSearchRequestOfferStatus
        
        '''<remarks/>
        Open
        
        '''<remarks/>
        Closed
    End Enum
    
    '''<remarks/>
    <System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://webservices.amazon.com/AWSECommerceService/2005-10-05")>  _
    Public Enum SimilarityLookupRequestSimilarityType
        
        '''<remarks/>
        Intersection
        
        '''<remarks/>
        Random
    End Enum
    
    '''<remarks/>
    <System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://webservices.amazon.com/AWSECommerceService/2005-10-05")>  _
    Public Enum SellerListingLookupRequestIdType
        
        '''<remarks/>
        Exchange
        
        '''<remarks/>
        Listing
    End Enum
End Namespace
