Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0"),  _
     System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '<summary>
        '  Returns the cached ResourceManager instance used by this class.
        '</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("StreamPlayer.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '<summary>
        '  Overrides the current thread's CurrentUICulture property for all
        '  resource lookups using this strongly typed resource class.
        '</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend ReadOnly Property acusticguitar() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("acusticguitar", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend ReadOnly Property bass() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("bass", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.IO.UnmanagedMemoryStream.
        '</summary>
        Friend ReadOnly Property Bass1() As System.IO.UnmanagedMemoryStream
            Get
                Return ResourceManager.GetStream("Bass1", resourceCulture)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.IO.UnmanagedMemoryStream.
        '</summary>
        Friend ReadOnly Property ClosedHiHat2() As System.IO.UnmanagedMemoryStream
            Get
                Return ResourceManager.GetStream("ClosedHiHat2", resourceCulture)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.IO.UnmanagedMemoryStream.
        '</summary>
        Friend ReadOnly Property CloseHiHat1() As System.IO.UnmanagedMemoryStream
            Get
                Return ResourceManager.GetStream("CloseHiHat1", resourceCulture)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.IO.UnmanagedMemoryStream.
        '</summary>
        Friend ReadOnly Property Cymbal1() As System.IO.UnmanagedMemoryStream
            Get
                Return ResourceManager.GetStream("Cymbal1", resourceCulture)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.IO.UnmanagedMemoryStream.
        '</summary>
        Friend ReadOnly Property Cymbal2() As System.IO.UnmanagedMemoryStream
            Get
                Return ResourceManager.GetStream("Cymbal2", resourceCulture)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend ReadOnly Property drums() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("drums", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend ReadOnly Property electricguitar() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("electricguitar", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.IO.UnmanagedMemoryStream.
        '</summary>
        Friend ReadOnly Property excite_plucked() As System.IO.UnmanagedMemoryStream
            Get
                Return ResourceManager.GetStream("excite_plucked", resourceCulture)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.IO.UnmanagedMemoryStream.
        '</summary>
        Friend ReadOnly Property MinCymbal1() As System.IO.UnmanagedMemoryStream
            Get
                Return ResourceManager.GetStream("MinCymbal1", resourceCulture)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.IO.UnmanagedMemoryStream.
        '</summary>
        Friend ReadOnly Property MinCymbal2() As System.IO.UnmanagedMemoryStream
            Get
                Return ResourceManager.GetStream("MinCymbal2", resourceCulture)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.IO.UnmanagedMemoryStream.
        '</summary>
        Friend ReadOnly Property Noise2() As System.IO.UnmanagedMemoryStream
            Get
                Return ResourceManager.GetStream("Noise2", resourceCulture)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.IO.UnmanagedMemoryStream.
        '</summary>
        Friend ReadOnly Property OpenHiHat() As System.IO.UnmanagedMemoryStream
            Get
                Return ResourceManager.GetStream("OpenHiHat", resourceCulture)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend ReadOnly Property piano() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("piano", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.IO.UnmanagedMemoryStream.
        '</summary>
        Friend ReadOnly Property Piano_noise() As System.IO.UnmanagedMemoryStream
            Get
                Return ResourceManager.GetStream("Piano_noise", resourceCulture)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.IO.UnmanagedMemoryStream.
        '</summary>
        Friend ReadOnly Property Snare() As System.IO.UnmanagedMemoryStream
            Get
                Return ResourceManager.GetStream("Snare", resourceCulture)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.IO.UnmanagedMemoryStream.
        '</summary>
        Friend ReadOnly Property Tom1() As System.IO.UnmanagedMemoryStream
            Get
                Return ResourceManager.GetStream("Tom1", resourceCulture)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.IO.UnmanagedMemoryStream.
        '</summary>
        Friend ReadOnly Property Tom2() As System.IO.UnmanagedMemoryStream
            Get
                Return ResourceManager.GetStream("Tom2", resourceCulture)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.IO.UnmanagedMemoryStream.
        '</summary>
        Friend ReadOnly Property Tom3() As System.IO.UnmanagedMemoryStream
            Get
                Return ResourceManager.GetStream("Tom3", resourceCulture)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.IO.UnmanagedMemoryStream.
        '</summary>
        Friend ReadOnly Property Tom4() As System.IO.UnmanagedMemoryStream
            Get
                Return ResourceManager.GetStream("Tom4", resourceCulture)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.IO.UnmanagedMemoryStream.
        '</summary>
        Friend ReadOnly Property Tom5() As System.IO.UnmanagedMemoryStream
            Get
                Return ResourceManager.GetStream("Tom5", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
