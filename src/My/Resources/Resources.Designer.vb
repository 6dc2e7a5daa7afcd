Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''  Klasa zasobu wyszukiwania wył±czaj╣ca argument typu dla ka┐dej metody.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Zwraca wystčpienie ResourceManager u┐ywane przez t╣ klas©.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("EVTAVO.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Przesłania właściwość CurrentUICulture bieżącego wątku dla wszystkich
        '''  przypadków przeszukiwania zasobów za pomocą tej klasy zasobu wyszukiwania.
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
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property BOM_16x16() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("BOM_16x16", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property BOM_32x32() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("BOM_32x32", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property DXF_PDF_16x16() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("DXF_PDF_16x16", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property DXF_PDF_32x32() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("DXF_PDF_32x32", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje zasób lokalizowany typu System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property LOGO_valsario_A4_300() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("LOGO_valsario_A4_300", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje zasób lokalizowany typu System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property LOGO_valsario_HQtest() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("LOGO_valsario_HQtest", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property OTW_16x16() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("OTW_16x16", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property OTW_32x32() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("OTW_32x32", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje zasób lokalizowany typu System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property PlaceholderImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("PlaceholderImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_ADDITIONAL_DIMENSION_16x16() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_ADDITIONAL_DIMENSION_16x16", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_ADDITIONAL_DIMENSION_32x32() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_ADDITIONAL_DIMENSION_32x32", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_BACKGROUND_16x16() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_BACKGROUND_16x16", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_BACKGROUND_32x32() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_BACKGROUND_32x32", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_CENTERLINE_16x16() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_CENTERLINE_16x16", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_CENTERLINE_32x32() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_CENTERLINE_32x32", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_CHANGE_REFERENCE_16x16() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_CHANGE_REFERENCE_16x16", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_CHANGE_REFERENCE_32x32() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_CHANGE_REFERENCE_32x32", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_CLEANER_OKRAG_16x16() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_CLEANER_OKRAG_16x16", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_CLEANER_OKRAG_32x32() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_CLEANER_OKRAG_32x32", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_CLOSE_16x16() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_CLOSE_16x16", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_CLOSE_32x32() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_CLOSE_32x32", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_COPY_IDW_16x16() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_COPY_IDW_16x16", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_COPY_IDW_32x32() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_COPY_IDW_32x32", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_DRAW_16x16_CYRKIEL() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_DRAW_16x16_CYRKIEL", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_DRAW_32x32_CYRKIEL() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_DRAW_32x32_CYRKIEL", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_DRAW_OKRAG_16x16() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_DRAW_OKRAG_16x16", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_DRAW_OKRAG_32x32() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_DRAW_OKRAG_32x32", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_END_16x16_ok() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_END_16x16_ok", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_END_32x32_ok() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_END_32x32_ok", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_FORM_16x16() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_FORM_16x16", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_FORM_32x32() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_FORM_32x32", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_HEAT_16x16() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_HEAT_16x16", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_HEAT_32x32() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_HEAT_32x32", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_HOLE_16x16() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_HOLE_16x16", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_HOLE_32x32() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_HOLE_32x32", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_IMAGE_16x16() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_IMAGE_16x16", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_IMAGE_32x32() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_IMAGE_32x32", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_INSERT_16x16() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_INSERT_16x16", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_INSERT_32x32() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_INSERT_32x32", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_INSPECTOR_16x16() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_INSPECTOR_16x16", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_INSPECTOR_32x32() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_INSPECTOR_32x32", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_KEEP_ORIGIN_16x16() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_KEEP_ORIGIN_16x16", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_KEEP_ORIGIN_32x32() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_KEEP_ORIGIN_32x32", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_LASER_16x16() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_LASER_16x16", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_LASER_32x32() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_LASER_32x32", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_LIBRARY_16x16() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_LIBRARY_16x16", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_LIBRARY_32x32() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_LIBRARY_32x32", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_NATIVE_16x16() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_NATIVE_16x16", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_NATIVE_32x32() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_NATIVE_32x32", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_NEUTRAL_16x16() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_NEUTRAL_16x16", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_NEUTRAL_32x32() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_NEUTRAL_32x32", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_OPEN_16x16() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_OPEN_16x16", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_OPEN_32x32() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_OPEN_32x32", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_PLANE_OFF_16x16() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_PLANE_OFF_16x16", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_PLANE_OFF_32x32() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_PLANE_OFF_32x32", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_PLANE_ON_16x16() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_PLANE_ON_16x16", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_PLANE_ON_32x32() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_PLANE_ON_32x32", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_QUANTITY_16x16() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_QUANTITY_16x16", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_QUANTITY_32x32() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_QUANTITY_32x32", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_SAVE_16x16() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_SAVE_16x16", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_SAVE_32x32() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_SAVE_32x32", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_SHUT_DRAWING_16x16() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_SHUT_DRAWING_16x16", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_SHUT_DRAWING_32x32() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_SHUT_DRAWING_32x32", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property EVTAVO_SETTINGS_16x16() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("EVTAVO_SETTINGS_16x16", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property EVTAVO_SETTINGS_32_32() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("EVTAVO_SETTINGS_32_32", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property EVTAVO_SHEET_DOWN_16x16() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("EVTAVO_SHEET_DOWN_16x16", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property EVTAVO_SHEET_DOWN_32x32() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("EVTAVO_SHEET_DOWN_32x32", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property EVTAVO_SHEET_UP_16x16() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("EVTAVO_SHEET_UP_16x16", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property EVTAVO_SHEET_UP_32x32() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("EVTAVO_SHEET_UP_32x32", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_START_16x16() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_START_16x16", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_START_32x32() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_START_32x32", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_STEP_16x16() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_STEP_16x16", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_STEP_32x32() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_STEP_32x32", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_TITLEBLOCK_16x16() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_TITLEBLOCK_16x16", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  Wyszukuje ikonę (Icon) podobną do (Ikona).
        '''</summary>
        Friend ReadOnly Property ROBO_TITLEBLOCK_32x32() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("ROBO_TITLEBLOCK_32x32", resourceCulture)
                Return CType(obj,System.Drawing.Icon)
            End Get
        End Property
    End Module
End Namespace
