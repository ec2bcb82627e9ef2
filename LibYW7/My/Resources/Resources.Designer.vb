Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("LibYW7.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to span.sup {
        '''      vertical-align: super;
        '''      font-size: 85%;
        '''  }
        '''
        '''span.subscript {
        '''      vertical-align: sub;
        '''      font-size: 85%;
        '''  }.
        '''</summary>
        Friend ReadOnly Property CSSEbook() As String
            Get
                Return ResourceManager.GetString("CSSEbook", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to \documentclass[&lt;DOCUMENTCLASSOPTIONS&gt;]{report}
        '''
        '''\usepackage[english]{babel} 
        '''\usepackage[T1]{fontenc}
        '''\usepackage[utf8]{inputenc}
        '''\usepackage{lmodern}
        '''\usepackage{graphicx}
        '''\usepackage{rotating} %for vertical ____________
        '''\usepackage{luacode} %for vertical ____________
        '''\usepackage{textcomp,lettrine}
        '''\usepackage{pagecolor,soulutf8} %for underline and strikethrough
        '''\usepackage[pdftex,bookmarks=true]{hyperref}
        '''\usepackage[top=.75in,bottom=2in,left=1.25in,right=1.25in]{geometry}
        '''\usepackage{background} %for WATERMARK
        '''\hypersetup {
        '''    plainpages=pdftex,
        '''    pdfpagemode={UseOutlines},
        '''     bookmarksopen=true,
        '''     bookmarksopenlevel=0,
        '''     bo [rest of string was truncated]&quot;;.
        '''</summary>
        Friend ReadOnly Property LatexHeader() As String
            Get
                Return ResourceManager.GetString("LatexHeader", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to &lt;!DOCTYPE html&gt;
        '''&lt;html&gt;
        '''
        '''&lt;head&gt;
        '''&lt;title&gt;YWEXPHTMLTITLE&lt;/title&gt;
        '''&lt;meta name=&quot;description&quot; content=&quot;YWEXPDESC&quot;&gt;
        '''&lt;meta charset=&quot;utf-8&quot;&gt;
        '''	&lt;link rel=&quot;stylesheet&quot; type=&quot;text/css&quot; href=&quot;DEFAULT.css&quot;&gt;
        '''&lt;/head&gt;
        '''
        '''&lt;body&gt;
        '''YWEXPHTMLCONTENT
        '''
        '''&lt;/body&gt;
        '''
        '''&lt;/html&gt;
        '''.
        '''</summary>
        Friend ReadOnly Property HtmlHEAD() As String
            Get
                Return ResourceManager.GetString("HtmlHEAD", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
