Imports System

Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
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
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("ZenmeTro.Resources", GetType(Resources).Assembly)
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
        '''  Looks up a localized resource of type System.Drawing.Icon similar to (Icon).
        '''</summary>
        Friend ReadOnly Property AdobeReaderLogo() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("AdobeReaderLogo", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to #CRScript
        '''
        '''' JavaScript source code
        '''
        ''';(function (win) {
        '''
        '''    &apos;use strict&apos;;
        '''
        '''    var _currentQueryRequest;
        '''    
        '''    win.autocomplete = function (selector) {
        '''        return new Awesomplete(selector, {
        '''            minChars: 2,
        '''            sort: function (a, b) {
        '''                return (a.label.toLowerCase() &lt; b.label.toLowerCase()) ? -1 : 1;
        '''            },
        '''            filter: function (text) {
        '''                if (_currentQueryRequest) {
        '''                    _currentQueryRequest.abort();
        '''                    _currentQueryRequest = null;
        '''                }
        '''            },
        '''            item: fun [rest of string was truncated]&quot;;.
        '''</summary>
        Friend ReadOnly Property awesomplete() As String
            Get
                Return ResourceManager.GetString("awesomplete", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Icon similar to (Icon).
        '''</summary>
        Friend ReadOnly Property baseline_add_black_18dp() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("baseline_add_black_18dp", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property ConnectionError() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("ConnectionError", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property CR_Zenbetra() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("CR_Zenbetra", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property CR_ZenbetraSprite() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("CR_ZenbetraSprite", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Icon similar to (Icon).
        '''</summary>
        Friend ReadOnly Property Cross_Icon() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("Cross_Icon", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to iVBORw0KGgoAAAANSUhEUgAAACAAAAAZCAQAAABkvstqAAAACXBIWXMAAAsTAAALEwEAmpwYAAAC
        '''f0lEQVRIx7XWS0gVURgH8J+mQWWUmRWlLdtUZEpBJpEVWJFhr4VPksqKSCHLMKpVmlAtkiIL
        '''WkQRCRWEPQhytfTRok3toCghxCdCCdks6lxnee/L7tf5ZoYzv/9/zjBzLgm3crpUClUlpAJS
        '''pXRlCESoj7UKJI/twgDW8ildxARyWai9IdaRUKuP7z7rWo0Z/KcHW5hIOSXUkPA4ThcwjTt0
        '''8AWNrDYQk9nILRQo5S89vGK+CXTGMp/wFGWRMQWXsYpxjKEW5/gZs3ikEvVE5CJWMJp5LKcR
        '''LR69xywxqLqS/Br6OMIUGJA3iHlcRI6exNyGwvseOTXk8yF26IzjIHvIZwdzycs/ZAWziMED
        '''dOvkpPCrWJhbLmMD4xlLLnADvfp4yALuEofiJK+IY6roF9V/cIZ6ilnCGfyjj9YI0j6qYeXC
        '''QZd8oA7Ygk4OqTFEu2rxn4mW0kKRSgtbhGlRS3iepulbMyb21owjVnwzLqBZ74cE+ByN0WwV
        '''y6lV+pzADf0Xyn/OiAm36JTfZS1f6GYJz92pVfVzxKqLhBDYTD8BjwDb6Ay0JFL4Pw8gXZAN
        '''VAD5QJsO2eb/uZSVelSQ6bviAMddHjgUmXGw4HkQMYEybAKG2ESiwowg2XgNyku0HSCDNoB1
        '''1NEfqKuPnzrjpGwTys2YRUID8CjwAGjVJdcCrUhosfeXMe5YbYnW/foyR2mkM36jD4Oyl2O7
        '''x3qaWMF3fXxVaEZSTB3VSJ3CbMAcsHCY1BsmwQ/o8yVTf/v2C6bNaQIAJ1x7AAAAAElFTkSu
        '''QmCC
        '''&quot;;.
        '''</summary>
        Friend ReadOnly Property DropDownArrow() As String
            Get
                Return ResourceManager.GetString("DropDownArrow", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to #ERRORFORM
        '''&lt;!DOCTYPE html&gt;
        '''&lt;html lang=&quot;en&quot;&gt;
        '''&lt;head&gt;
        '''    &lt;meta charset=&quot;utf-8&quot;&gt;
        '''    &lt;title&gt;Error Divert Form&lt;/title&gt;
        '''    &lt;link rel=&quot;stylesheet&quot; type=&quot;text/css&quot; href=&quot;4.0.1.502_ErrorDivertForm.css&quot;&gt;
        '''&lt;/head&gt;
        '''&lt;body&gt;
        '''
        '''&lt;img src=&quot;CR_ZenbetraSprite.png&quot; id=&quot;CR_ZenbetraSprite&quot;&gt;
        '''
        '''    &lt;div id=&quot;content&quot;&gt;
        '''        &lt;div class=&quot;popup-body&quot; style=&quot;display:none;&quot;&gt;
        '''            &lt;div class=&quot;delay-primary&quot; ondragover=&quot;Script.allowDrop(event)&quot; ondrop=&quot;Script.drop(event);Script.hideErrorPopUp();&quot; style=&quot;visib [rest of string was truncated]&quot;;.
        '''</summary>
        Friend ReadOnly Property ErrorDivertForm() As String
            Get
                Return ResourceManager.GetString("ErrorDivertForm", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property error_outline_black_24dp() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("error_outline_black_24dp", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to #RESETPASSWORD
        '''&lt;!DOCTYPE html&gt;
        '''&lt;html lang=&quot;en&quot;&gt;
        '''&lt;head&gt;
        '''    &lt;meta charset=&quot;utf-8&quot;&gt;
        '''    &lt;title&gt;Reset your password&lt;/title&gt;
        '''    &lt;link rel=&quot;stylesheet&quot; type=&quot;text/css&quot; href=&quot;4.0.1.502_ResetPasswordForm.css&quot;/&gt;
        '''&lt;/head&gt;
        '''&lt;body&gt;
        '''&lt;img src=&quot;CR_ZenbetraSprite.png&quot; id=&quot;CR_ZenbetraSprite&quot;&gt;
        '''&lt;div id=&quot;content&quot;&gt;
        '''
        '''    &lt;div class=&quot;header&quot;&gt;
        '''        &lt;div class=&quot;logo&quot;&gt;
        '''            &lt;img src=&quot;CR_Zenbetra.png&quot;&gt;
        '''            &lt;span class=&quot;title&quot;&gt;Zenbetra&lt;/span&gt;
        '''        &lt;/div&gt;
        '''        &lt;button class=&quot;close&quot; onclick=&quot;S [rest of string was truncated]&quot;;.
        '''</summary>
        Friend ReadOnly Property ResetPasswordForm() As String
            Get
                Return ResourceManager.GetString("ResetPasswordForm", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property send_24px() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("send_24px", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Settings_Cog_Icon() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Settings_Cog_Icon", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property splash_screen_logo() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("splash_screen_logo", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to &lt;svg xmlns=&quot;http://www.w3.org/2000/svg&quot; width=&quot;9&quot; height=&quot;15&quot;&gt;&lt;path fill-rule=&quot;evenodd&quot; d=&quot;M3.543 3.515a.786.786 0 0 0 0 1.066l2.505 2.492L3.543 9.7a.786.786 0 0 0 .202.77.68.68 0 0 0 .943 0L7.936 6.5a.786.786 0 0 0 0-1.066L4.688 2.25a.679.679 0 0 0-.943-.002.787.787 0 0 0-.202.767z&quot;/&gt;&lt;/svg&gt;.
        '''</summary>
        Friend ReadOnly Property SupportForm_arrowDown() As String
            Get
                Return ResourceManager.GetString("SupportForm_arrowDown", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to &lt;svg xmlns=&quot;http://www.w3.org/2000/svg&quot; width=&quot;9&quot; height=&quot;15&quot;&gt;&lt;path fill-rule=&quot;evenodd&quot; d=&quot;M3.543 3.515a.786.786 0 0 0 0 1.066l2.505 2.492L3.543 9.7a.786.786 0 0 0 .202.77.68.68 0 0 0 .943 0L7.937 6.5a.786.786 0 0 0 0-1.066L4.688 2.25a.679.679 0 0 0-.943-.002.787.787 0 0 0-.202.767z&quot;/&gt;&lt;/svg&gt;.
        '''</summary>
        Friend ReadOnly Property SupportForm_arrowRight() As String
            Get
                Return ResourceManager.GetString("SupportForm_arrowRight", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Icon similar to (Icon).
        '''</summary>
        Friend ReadOnly Property transparent() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("transparent", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to &lt;svg xmlns=&quot;http://www.w3.org/2000/svg&quot; width=&quot;8.713&quot; height=&quot;7.072&quot;&gt;&lt;path data-name=&quot;Subtraction 14&quot; d=&quot;M3.416 7.07a.561.561 0 0 1-.129-.017.527.527 0 0 1-.234-.13L.158 4.047a.534.534 0 0 1 .376-.913.55.55 0 0 1 .376.147l2.505 2.492L8.178.153a.55.55 0 0 1 .376-.147.534.534 0 0 1 .376.913L3.8 6.923a.547.547 0 0 1-.386.147z&quot;/&gt;&lt;/svg&gt;.
        '''</summary>
        Friend ReadOnly Property Tick_Icon() As String
            Get
                Return ResourceManager.GetString("Tick_Icon", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Icon similar to (Icon).
        '''</summary>
        Friend ReadOnly Property Tick_Logo() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("Tick_Logo", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Tick_No_Delay() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Tick_No_Delay", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Icon similar to (Icon).
        '''</summary>
        Friend ReadOnly Property tick_outline() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("tick-outline", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property WarningLogo() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("WarningLogo", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to &lt;?xml version=&quot;1.0&quot; encoding=&quot;utf-8&quot;?&gt;
        '''&lt;svg version=&quot;1.1&quot; id=&quot;Layer_1&quot; xmlns=&quot;http://www.w3.org/2000/svg&quot; xmlns:xlink=&quot;http://www.w3.org/1999/xlink&quot; x=&quot;0px&quot; y=&quot;0px&quot;
        '''	 width=&quot;615px&quot; height=&quot;150px&quot; viewBox=&quot;70 -36 615 150&quot; enable-background=&quot;new 70 -36 615 150&quot; xml:space=&quot;preserve&quot;&gt;
        '''&lt;title&gt;Success&lt;/title&gt;
        '''&lt;desc&gt;Created with Sketch.&lt;/desc&gt;
        '''&lt;defs&gt;
        '''&lt;/defs&gt;
        '''&lt;g id=&quot;Page-1&quot; sketch:type=&quot;MSPage&quot;&gt;
        '''	&lt;g id=&quot;CR_ZenbetraSprite&quot; sketch:type=&quot;MSLayerGroup&quot;&gt;
        '''		&lt;rect id=&quot;A-questions-back&quot; x=&quot;70&quot; y=&quot;-36&quot; sketch:type=&quot;MSShapeGro [rest of string was truncated]&quot;;.
        '''</summary>
        Friend ReadOnly Property WelcomeForm() As String
            Get
                Return ResourceManager.GetString("WelcomeForm", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to &lt;?xml version=&quot;1.0&quot; encoding=&quot;utf-8&quot;?&gt;
        '''&lt;svg version=&quot;1.1&quot; id=&quot;Layer_1&quot; xmlns=&quot;http://www.w3.org/2000/svg&quot; xmlns:xlink=&quot;http://www.w3.org/1999/xlink&quot; x=&quot;0px&quot; y=&quot;0px&quot;
        '''	 width=&quot;0px&quot; height=&quot;0px&quot; viewBox=&quot;-1 -1 0 0&quot; enable-background=&quot;new -1 -1 0 0&quot; xml:space=&quot;preserve&quot;&gt;
        '''	&lt;g id=&quot;SPRITE_ACTIVE&quot; sketch:type=&quot;MSLayerGroup&quot;&gt;
        '''	&lt;/g&gt;
        '''	&lt;g id=&quot;SPRITE_GANDALF&quot; sketch:type=&quot;MSLayerGroup&quot;&gt;
        '''		&lt;circle id=&quot;Oval&quot; sketch:type=&quot;MSShapeGroup&quot; cx=&quot;0&quot; cy=&quot;0&quot; r=&quot;0&quot;/&gt;
        '''	&lt;/g&gt;
        '''&lt;/svg&gt;.
        '''</summary>
        Friend ReadOnly Property welcomeFormSprite() As String
            Get
                Return ResourceManager.GetString("welcomeFormSprite", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property sync_now() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sync_now", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property zenbetra() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("zenbetra", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
