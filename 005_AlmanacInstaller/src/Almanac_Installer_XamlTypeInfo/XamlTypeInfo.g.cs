#pragma warning disable 169 // There is no reference to this field
#pragma warning disable 1591 // Custom markup extensions do not require documentation comments

namespace AlmanacInstaller.Almanac_Installer_XamlTypeInfo {
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.UI.Xaml.Markup.Compiler"," 3.0.0.2609")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    internal class XamlTypeInfoProvider {
        private string[] _typeNameTable;
        private global::System.Type[] _typeTable;
        private global::System.Collections.Generic.List<global::Microsoft.UI.Xaml.Markup.IXamlMetadataProvider> _otherProviders;

        public global::Microsoft.UI.Xaml.Markup.IXamlType GetXamlTypeByType(global::System.Type type) {
            global::Microsoft.UI.Xaml.Markup.IXamlType xamlType;
            lock (_xamlTypeCacheByType)
            {			
                if (_xamlTypeCacheByType.TryGetValue(type, out xamlType))
                {
                    return xamlType;
                }
    
                int typeIndex = LookupTypeIndexByType(type);			

                if(typeIndex != -1)
                {
                    xamlType = CreateXamlType(typeIndex);
                }

                // If a XamlType could not be retrieved by type from local providers or
                // XamlType is a stub reference, attempt to retrieve through XmlnsDefinition providers.
                XamlUserType existingXamlUserType = xamlType as XamlUserType;
                if(xamlType == null || (existingXamlUserType != null && existingXamlUserType.IsReturnTypeStub && !existingXamlUserType.IsLocalType))
                {
                    global::Microsoft.UI.Xaml.Markup.IXamlType foreignXamlType = CheckOtherMetadataProvidersForType(type);
                    if (foreignXamlType != null)
                    {
                        // Either other metadata provider ignores stubs or this is first result, so use it.
                        // Otherwise stub result returned from this provider is used.
                        if (foreignXamlType.IsConstructible || xamlType == null)
                        {
                            xamlType = foreignXamlType;
                        }
                    }
                }
    
                if(xamlType != null)
                {
                    _xamlTypeCacheByName.Add(xamlType.FullName, xamlType);
                    _xamlTypeCacheByType.Add(xamlType.UnderlyingType, xamlType);
                }
            }
            return xamlType;
        }

        public global::Microsoft.UI.Xaml.Markup.IXamlType GetXamlTypeByName(string typeName) {
            if (string.IsNullOrEmpty(typeName))
            {
                return null;
            }
            global::Microsoft.UI.Xaml.Markup.IXamlType xamlType;
            lock (_xamlTypeCacheByType)
            {
                if (_xamlTypeCacheByName.TryGetValue(typeName, out xamlType))
                {
                    return xamlType;
                }
    
                int typeIndex = LookupTypeIndexByName(typeName);

                if(typeIndex != -1)
                {
                    xamlType = CreateXamlType(typeIndex);
                }

                // If a XamlType could not be retrieved by type from local providers or
                // XamlType is a stub reference, attempt to retrieve through XmlnsDefinition providers.
                XamlUserType existingXamlUserType = xamlType as XamlUserType;
                if(xamlType == null || (existingXamlUserType != null && existingXamlUserType.IsReturnTypeStub && !existingXamlUserType.IsLocalType))
                {
                    global::Microsoft.UI.Xaml.Markup.IXamlType foreignXamlType = CheckOtherMetadataProvidersForName(typeName);
                    if(foreignXamlType != null)
                    {
                        // Either other metadata provider ignores stubs or this is first result, so use it.
                        // Otherwise stub result returned from this provider is used.
                        if (foreignXamlType.IsConstructible || xamlType==null)
                        {
                            xamlType = foreignXamlType;
                        }
                    }
                }
                if(xamlType != null)
                {
                    _xamlTypeCacheByName.Add(xamlType.FullName, xamlType);
                    _xamlTypeCacheByType.Add(xamlType.UnderlyingType, xamlType);
                }
            }
            return xamlType;
        }

        public global::Microsoft.UI.Xaml.Markup.IXamlMember GetMemberByLongName(string longMemberName) {
            if (string.IsNullOrEmpty(longMemberName))
            {
                return null;
            }
            global::Microsoft.UI.Xaml.Markup.IXamlMember xamlMember;
            lock (_xamlMembers)
            {
                if (_xamlMembers.TryGetValue(longMemberName, out xamlMember))
                {
                    return xamlMember;
                }
    
                xamlMember = CreateXamlMember(longMemberName);
                if(xamlMember != null)
                {
                    _xamlMembers.Add(longMemberName, xamlMember);
                }
            }
            return xamlMember;
        }

        private void InitTypeTables()
        {
            _typeNameTable = new string[29];
            _typeNameTable[0] = "Microsoft.UI.Xaml.Controls.XamlControlsResources";
            _typeNameTable[1] = "Microsoft.UI.Xaml.ResourceDictionary";
            _typeNameTable[2] = "Object";
            _typeNameTable[3] = "Boolean";
            _typeNameTable[4] = "Root.WinUI.Controls.RootTitleBox";
            _typeNameTable[5] = "Microsoft.UI.Xaml.Controls.UserControl";
            _typeNameTable[6] = "String";
            _typeNameTable[7] = "Microsoft.UI.Xaml.FrameworkElement";
            _typeNameTable[8] = "Microsoft.UI.Xaml.Controls.Button";
            _typeNameTable[9] = "Microsoft.UI.Xaml.Controls.InfoBar";
            _typeNameTable[10] = "Microsoft.UI.Xaml.Controls.Control";
            _typeNameTable[11] = "Microsoft.UI.Xaml.Controls.InfoBarSeverity";
            _typeNameTable[12] = "System.Enum";
            _typeNameTable[13] = "System.ValueType";
            _typeNameTable[14] = "Microsoft.UI.Xaml.Controls.Primitives.ButtonBase";
            _typeNameTable[15] = "System.Windows.Input.ICommand";
            _typeNameTable[16] = "Microsoft.UI.Xaml.Style";
            _typeNameTable[17] = "Microsoft.UI.Xaml.DataTemplate";
            _typeNameTable[18] = "Microsoft.UI.Xaml.Controls.IconSource";
            _typeNameTable[19] = "Microsoft.UI.Xaml.Controls.InfoBarTemplateSettings";
            _typeNameTable[20] = "Microsoft.UI.Xaml.DependencyObject";
            _typeNameTable[21] = "Microsoft.UI.Xaml.Controls.ProgressBar";
            _typeNameTable[22] = "Microsoft.UI.Xaml.Controls.Primitives.RangeBase";
            _typeNameTable[23] = "Microsoft.UI.Xaml.Controls.ProgressBarTemplateSettings";
            _typeNameTable[24] = "AlmanacInstaller.SetupWindow";
            _typeNameTable[25] = "Microsoft.UI.Xaml.Window";
            _typeNameTable[26] = "Microsoft.UI.Xaml.Controls.TreeViewNode";
            _typeNameTable[27] = "System.Collections.Generic.IList`1<Microsoft.UI.Xaml.Controls.TreeViewNode>";
            _typeNameTable[28] = "Int32";

            _typeTable = new global::System.Type[29];
            _typeTable[0] = typeof(global::Microsoft.UI.Xaml.Controls.XamlControlsResources);
            _typeTable[1] = typeof(global::Microsoft.UI.Xaml.ResourceDictionary);
            _typeTable[2] = typeof(global::System.Object);
            _typeTable[3] = typeof(global::System.Boolean);
            _typeTable[4] = typeof(global::Root.WinUI.Controls.RootTitleBox);
            _typeTable[5] = typeof(global::Microsoft.UI.Xaml.Controls.UserControl);
            _typeTable[6] = typeof(global::System.String);
            _typeTable[7] = typeof(global::Microsoft.UI.Xaml.FrameworkElement);
            _typeTable[8] = typeof(global::Microsoft.UI.Xaml.Controls.Button);
            _typeTable[9] = typeof(global::Microsoft.UI.Xaml.Controls.InfoBar);
            _typeTable[10] = typeof(global::Microsoft.UI.Xaml.Controls.Control);
            _typeTable[11] = typeof(global::Microsoft.UI.Xaml.Controls.InfoBarSeverity);
            _typeTable[12] = typeof(global::System.Enum);
            _typeTable[13] = typeof(global::System.ValueType);
            _typeTable[14] = typeof(global::Microsoft.UI.Xaml.Controls.Primitives.ButtonBase);
            _typeTable[15] = typeof(global::System.Windows.Input.ICommand);
            _typeTable[16] = typeof(global::Microsoft.UI.Xaml.Style);
            _typeTable[17] = typeof(global::Microsoft.UI.Xaml.DataTemplate);
            _typeTable[18] = typeof(global::Microsoft.UI.Xaml.Controls.IconSource);
            _typeTable[19] = typeof(global::Microsoft.UI.Xaml.Controls.InfoBarTemplateSettings);
            _typeTable[20] = typeof(global::Microsoft.UI.Xaml.DependencyObject);
            _typeTable[21] = typeof(global::Microsoft.UI.Xaml.Controls.ProgressBar);
            _typeTable[22] = typeof(global::Microsoft.UI.Xaml.Controls.Primitives.RangeBase);
            _typeTable[23] = typeof(global::Microsoft.UI.Xaml.Controls.ProgressBarTemplateSettings);
            _typeTable[24] = typeof(global::AlmanacInstaller.SetupWindow);
            _typeTable[25] = typeof(global::Microsoft.UI.Xaml.Window);
            _typeTable[26] = typeof(global::Microsoft.UI.Xaml.Controls.TreeViewNode);
            _typeTable[27] = typeof(global::System.Collections.Generic.IList<global::Microsoft.UI.Xaml.Controls.TreeViewNode>);
            _typeTable[28] = typeof(global::System.Int32);
        }

        private int LookupTypeIndexByName(string typeName)
        {
            if(_typeNameTable==null)
            {
                InitTypeTables();
            }

            for (int i=0; i<_typeNameTable.Length; i++)
            {
                if(0 == string.CompareOrdinal(_typeNameTable[i], typeName))
                {
                    return i;
                }
            }
            return -1;
        }

        private int LookupTypeIndexByType(global::System.Type type)
        {
            if(_typeTable==null)
            {
                InitTypeTables();
            }

            for (int i=0; i<_typeTable.Length; i++)
            {
                if(type == _typeTable[i])
                {
                    return i;
                }
            }
            return -1;
        }

        private object Activate_0_XamlControlsResources() { return new global::Microsoft.UI.Xaml.Controls.XamlControlsResources(); }
        private object Activate_4_RootTitleBox() { return new global::Root.WinUI.Controls.RootTitleBox(); }
        private object Activate_9_InfoBar() { return new global::Microsoft.UI.Xaml.Controls.InfoBar(); }
        private object Activate_19_InfoBarTemplateSettings() { return new global::Microsoft.UI.Xaml.Controls.InfoBarTemplateSettings(); }
        private object Activate_21_ProgressBar() { return new global::Microsoft.UI.Xaml.Controls.ProgressBar(); }
        private object Activate_24_SetupWindow() { return new global::AlmanacInstaller.SetupWindow(); }
        private object Activate_26_TreeViewNode() { return new global::Microsoft.UI.Xaml.Controls.TreeViewNode(); }
        private void StaticInitializer_0_XamlControlsResources() { global::System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(global::Microsoft.UI.Xaml.Controls.XamlControlsResources).TypeHandle); }
        private void StaticInitializer_4_RootTitleBox() { global::System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(global::Root.WinUI.Controls.RootTitleBox).TypeHandle); }
        private void StaticInitializer_9_InfoBar() { global::System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(global::Microsoft.UI.Xaml.Controls.InfoBar).TypeHandle); }
        private void StaticInitializer_11_InfoBarSeverity() { global::System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(global::Microsoft.UI.Xaml.Controls.InfoBarSeverity).TypeHandle); }
        private void StaticInitializer_12_Enum() { global::System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(global::System.Enum).TypeHandle); }
        private void StaticInitializer_13_ValueType() { global::System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(global::System.ValueType).TypeHandle); }
        private void StaticInitializer_15_ICommand() { global::System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(global::System.Windows.Input.ICommand).TypeHandle); }
        private void StaticInitializer_19_InfoBarTemplateSettings() { global::System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(global::Microsoft.UI.Xaml.Controls.InfoBarTemplateSettings).TypeHandle); }
        private void StaticInitializer_21_ProgressBar() { global::System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(global::Microsoft.UI.Xaml.Controls.ProgressBar).TypeHandle); }
        private void StaticInitializer_23_ProgressBarTemplateSettings() { global::System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(global::Microsoft.UI.Xaml.Controls.ProgressBarTemplateSettings).TypeHandle); }
        private void StaticInitializer_24_SetupWindow() { global::System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(global::AlmanacInstaller.SetupWindow).TypeHandle); }
        private void StaticInitializer_26_TreeViewNode() { global::System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(global::Microsoft.UI.Xaml.Controls.TreeViewNode).TypeHandle); }
        private void StaticInitializer_27_IList() { global::System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(global::System.Collections.Generic.IList<global::Microsoft.UI.Xaml.Controls.TreeViewNode>).TypeHandle); }
        private void MapAdd_0_XamlControlsResources(object instance, object key, object item) { ((global::System.Collections.Generic.IDictionary<object, object>) instance).Add(key, item); }
        private void VectorAdd_27_IList(object instance, object item) { ((global::System.Collections.Generic.ICollection<global::Microsoft.UI.Xaml.Controls.TreeViewNode>) instance).Add((global::Microsoft.UI.Xaml.Controls.TreeViewNode) item); }

        private global::Microsoft.UI.Xaml.Markup.IXamlType CreateXamlType(int typeIndex)
        {
            XamlSystemBaseType xamlType = null; 

            string typeName = _typeNameTable[typeIndex];
            global::System.Type type = _typeTable[typeIndex];

            switch (typeIndex)
            {

            case 0:
                {
                    XamlUserType userType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Microsoft.UI.Xaml.ResourceDictionary"));
                    userType.Activator = Activate_0_XamlControlsResources;
                    userType.StaticInitializer = StaticInitializer_0_XamlControlsResources;
                    userType.DictionaryAdd = MapAdd_0_XamlControlsResources;
                    userType.AddMemberName("UseCompactResources");
                    xamlType = userType;
                }
                break;

            case 1:
                {
                    xamlType = new XamlSystemBaseType(typeName, type);
                }
                break;

            case 2:
                {
                    xamlType = new XamlSystemBaseType(typeName, type);
                }
                break;

            case 3:
                {
                    xamlType = new XamlSystemBaseType(typeName, type);
                }
                break;

            case 4:
                {
                    XamlUserType userType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Microsoft.UI.Xaml.Controls.UserControl"));
                    userType.Activator = Activate_4_RootTitleBox;
                    userType.StaticInitializer = StaticInitializer_4_RootTitleBox;
                    userType.AddMemberName("IconContent");
                    userType.AddMemberName("Title");
                    userType.AddMemberName("Subtitle");
                    userType.AddMemberName("ActionContent");
                    userType.AddMemberName("RightContent");
                    userType.AddMemberName("FullHeightActionContent");
                    userType.AddMemberName("FullHeightContent");
                    userType.AddMemberName("DragRegion");
                    userType.AddMemberName("FirstSecondaryButton");
                    userType.AddMemberName("SecondSecondaryButton");
                    userType.AddMemberName("ThirdSecondaryButton");
                    userType.AddMemberName("FullHeightButton");
                    xamlType = userType;
                }
                break;

            case 5:
                {
                    xamlType = new XamlSystemBaseType(typeName, type);
                }
                break;

            case 6:
                {
                    xamlType = new XamlSystemBaseType(typeName, type);
                }
                break;

            case 7:
                {
                    xamlType = new XamlSystemBaseType(typeName, type);
                }
                break;

            case 8:
                {
                    xamlType = new XamlSystemBaseType(typeName, type);
                }
                break;

            case 9:
                {
                    XamlUserType userType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Microsoft.UI.Xaml.Controls.Control"));
                    userType.Activator = Activate_9_InfoBar;
                    userType.StaticInitializer = StaticInitializer_9_InfoBar;
                    userType.SetContentPropertyName("Microsoft.UI.Xaml.Controls.InfoBar.Content");
                    userType.AddMemberName("Content");
                    userType.AddMemberName("IsOpen");
                    userType.AddMemberName("IsClosable");
                    userType.AddMemberName("Severity");
                    userType.AddMemberName("ActionButton");
                    userType.AddMemberName("CloseButtonCommand");
                    userType.AddMemberName("CloseButtonCommandParameter");
                    userType.AddMemberName("CloseButtonStyle");
                    userType.AddMemberName("ContentTemplate");
                    userType.AddMemberName("IconSource");
                    userType.AddMemberName("IsIconVisible");
                    userType.AddMemberName("Message");
                    userType.AddMemberName("TemplateSettings");
                    userType.AddMemberName("Title");
                    xamlType = userType;
                }
                break;

            case 10:
                {
                    xamlType = new XamlSystemBaseType(typeName, type);
                }
                break;

            case 11:
                {
                    XamlUserType userType = new XamlUserType(this, typeName, type, GetXamlTypeByName("System.Enum"));
                    userType.StaticInitializer = StaticInitializer_11_InfoBarSeverity;
                    userType.AddEnumValue("Informational", global::Microsoft.UI.Xaml.Controls.InfoBarSeverity.Informational);
                    userType.AddEnumValue("Success", global::Microsoft.UI.Xaml.Controls.InfoBarSeverity.Success);
                    userType.AddEnumValue("Warning", global::Microsoft.UI.Xaml.Controls.InfoBarSeverity.Warning);
                    userType.AddEnumValue("Error", global::Microsoft.UI.Xaml.Controls.InfoBarSeverity.Error);
                    xamlType = userType;
                }
                break;

            case 12:
                {
                    xamlType = new XamlUserType(this, typeName, type, GetXamlTypeByName("System.ValueType"));
                    ((XamlUserType)xamlType).StaticInitializer = StaticInitializer_12_Enum;
                }
                break;

            case 13:
                {
                    xamlType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Object"));
                    ((XamlUserType)xamlType).StaticInitializer = StaticInitializer_13_ValueType;
                }
                break;

            case 14:
                {
                    xamlType = new XamlSystemBaseType(typeName, type);
                }
                break;

            case 15:
                {
                    XamlUserType userType = new XamlUserType(this, typeName, type, null);
                    userType.StaticInitializer = StaticInitializer_15_ICommand;
                    userType.SetIsReturnTypeStub();
                    xamlType = userType;
                }
                break;

            case 16:
                {
                    xamlType = new XamlSystemBaseType(typeName, type);
                }
                break;

            case 17:
                {
                    xamlType = new XamlSystemBaseType(typeName, type);
                }
                break;

            case 18:
                {
                    xamlType = new XamlSystemBaseType(typeName, type);
                }
                break;

            case 19:
                {
                    XamlUserType userType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Microsoft.UI.Xaml.DependencyObject"));
                    userType.StaticInitializer = StaticInitializer_19_InfoBarTemplateSettings;
                    userType.SetIsReturnTypeStub();
                    xamlType = userType;
                }
                break;

            case 20:
                {
                    xamlType = new XamlSystemBaseType(typeName, type);
                }
                break;

            case 21:
                {
                    XamlUserType userType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Microsoft.UI.Xaml.Controls.Primitives.RangeBase"));
                    userType.Activator = Activate_21_ProgressBar;
                    userType.StaticInitializer = StaticInitializer_21_ProgressBar;
                    userType.AddMemberName("IsIndeterminate");
                    userType.AddMemberName("ShowError");
                    userType.AddMemberName("ShowPaused");
                    userType.AddMemberName("TemplateSettings");
                    xamlType = userType;
                }
                break;

            case 22:
                {
                    xamlType = new XamlSystemBaseType(typeName, type);
                }
                break;

            case 23:
                {
                    XamlUserType userType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Microsoft.UI.Xaml.DependencyObject"));
                    userType.StaticInitializer = StaticInitializer_23_ProgressBarTemplateSettings;
                    userType.SetIsReturnTypeStub();
                    xamlType = userType;
                }
                break;

            case 24:
                {
                    XamlUserType userType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Microsoft.UI.Xaml.Window"));
                    userType.Activator = Activate_24_SetupWindow;
                    userType.StaticInitializer = StaticInitializer_24_SetupWindow;
                    userType.SetIsLocalType();
                    xamlType = userType;
                }
                break;

            case 25:
                {
                    xamlType = new XamlSystemBaseType(typeName, type);
                }
                break;

            case 26:
                {
                    XamlUserType userType = new XamlUserType(this, typeName, type, GetXamlTypeByName("Microsoft.UI.Xaml.DependencyObject"));
                    userType.Activator = Activate_26_TreeViewNode;
                    userType.StaticInitializer = StaticInitializer_26_TreeViewNode;
                    userType.AddMemberName("Children");
                    userType.AddMemberName("Content");
                    userType.AddMemberName("Depth");
                    userType.AddMemberName("HasChildren");
                    userType.AddMemberName("HasUnrealizedChildren");
                    userType.AddMemberName("IsExpanded");
                    userType.AddMemberName("Parent");
                    userType.SetIsBindable();
                    xamlType = userType;
                }
                break;

            case 27:
                {
                    XamlUserType userType = new XamlUserType(this, typeName, type, null);
                    userType.StaticInitializer = StaticInitializer_27_IList;
                    userType.CollectionAdd = VectorAdd_27_IList;
                    userType.SetIsReturnTypeStub();
                    xamlType = userType;
                }
                break;

            case 28:
                {
                    xamlType = new XamlSystemBaseType(typeName, type);
                }
                break;
            }
            return xamlType;
        }

        private object get_0_XamlControlsResources_UseCompactResources(object instance)
        {
            var that = (global::Microsoft.UI.Xaml.Controls.XamlControlsResources)instance;
            return that.UseCompactResources;
        }
        private void set_0_XamlControlsResources_UseCompactResources(object instance, object Value)
        {
            var that = (global::Microsoft.UI.Xaml.Controls.XamlControlsResources)instance;
            that.UseCompactResources = (global::System.Boolean) Value;
        }
        private object get_1_RootTitleBox_IconContent(object instance)
        {
            var that = (global::Root.WinUI.Controls.RootTitleBox)instance;
            return that.IconContent;
        }
        private void set_1_RootTitleBox_IconContent(object instance, object Value)
        {
            var that = (global::Root.WinUI.Controls.RootTitleBox)instance;
            that.IconContent = Value;
        }
        private object get_2_RootTitleBox_Title(object instance)
        {
            var that = (global::Root.WinUI.Controls.RootTitleBox)instance;
            return that.Title;
        }
        private void set_2_RootTitleBox_Title(object instance, object Value)
        {
            var that = (global::Root.WinUI.Controls.RootTitleBox)instance;
            that.Title = (global::System.String) Value;
        }
        private object get_3_RootTitleBox_Subtitle(object instance)
        {
            var that = (global::Root.WinUI.Controls.RootTitleBox)instance;
            return that.Subtitle;
        }
        private void set_3_RootTitleBox_Subtitle(object instance, object Value)
        {
            var that = (global::Root.WinUI.Controls.RootTitleBox)instance;
            that.Subtitle = (global::System.String) Value;
        }
        private object get_4_RootTitleBox_ActionContent(object instance)
        {
            var that = (global::Root.WinUI.Controls.RootTitleBox)instance;
            return that.ActionContent;
        }
        private void set_4_RootTitleBox_ActionContent(object instance, object Value)
        {
            var that = (global::Root.WinUI.Controls.RootTitleBox)instance;
            that.ActionContent = Value;
        }
        private object get_5_RootTitleBox_RightContent(object instance)
        {
            var that = (global::Root.WinUI.Controls.RootTitleBox)instance;
            return that.RightContent;
        }
        private void set_5_RootTitleBox_RightContent(object instance, object Value)
        {
            var that = (global::Root.WinUI.Controls.RootTitleBox)instance;
            that.RightContent = Value;
        }
        private object get_6_RootTitleBox_FullHeightActionContent(object instance)
        {
            var that = (global::Root.WinUI.Controls.RootTitleBox)instance;
            return that.FullHeightActionContent;
        }
        private void set_6_RootTitleBox_FullHeightActionContent(object instance, object Value)
        {
            var that = (global::Root.WinUI.Controls.RootTitleBox)instance;
            that.FullHeightActionContent = Value;
        }
        private object get_7_RootTitleBox_FullHeightContent(object instance)
        {
            var that = (global::Root.WinUI.Controls.RootTitleBox)instance;
            return that.FullHeightContent;
        }
        private void set_7_RootTitleBox_FullHeightContent(object instance, object Value)
        {
            var that = (global::Root.WinUI.Controls.RootTitleBox)instance;
            that.FullHeightContent = Value;
        }
        private object get_8_RootTitleBox_DragRegion(object instance)
        {
            var that = (global::Root.WinUI.Controls.RootTitleBox)instance;
            return that.DragRegion;
        }
        private object get_9_RootTitleBox_FirstSecondaryButton(object instance)
        {
            var that = (global::Root.WinUI.Controls.RootTitleBox)instance;
            return that.FirstSecondaryButton;
        }
        private object get_10_RootTitleBox_SecondSecondaryButton(object instance)
        {
            var that = (global::Root.WinUI.Controls.RootTitleBox)instance;
            return that.SecondSecondaryButton;
        }
        private object get_11_RootTitleBox_ThirdSecondaryButton(object instance)
        {
            var that = (global::Root.WinUI.Controls.RootTitleBox)instance;
            return that.ThirdSecondaryButton;
        }
        private object get_12_RootTitleBox_FullHeightButton(object instance)
        {
            var that = (global::Root.WinUI.Controls.RootTitleBox)instance;
            return that.FullHeightButton;
        }
        private object get_13_InfoBar_Content(object instance)
        {
            var that = (global::Microsoft.UI.Xaml.Controls.InfoBar)instance;
            return that.Content;
        }
        private void set_13_InfoBar_Content(object instance, object Value)
        {
            var that = (global::Microsoft.UI.Xaml.Controls.InfoBar)instance;
            that.Content = Value;
        }
        private object get_14_InfoBar_IsOpen(object instance)
        {
            var that = (global::Microsoft.UI.Xaml.Controls.InfoBar)instance;
            return that.IsOpen;
        }
        private void set_14_InfoBar_IsOpen(object instance, object Value)
        {
            var that = (global::Microsoft.UI.Xaml.Controls.InfoBar)instance;
            that.IsOpen = (global::System.Boolean) Value;
        }
        private object get_15_InfoBar_IsClosable(object instance)
        {
            var that = (global::Microsoft.UI.Xaml.Controls.InfoBar)instance;
            return that.IsClosable;
        }
        private void set_15_InfoBar_IsClosable(object instance, object Value)
        {
            var that = (global::Microsoft.UI.Xaml.Controls.InfoBar)instance;
            that.IsClosable = (global::System.Boolean) Value;
        }
        private object get_16_InfoBar_Severity(object instance)
        {
            var that = (global::Microsoft.UI.Xaml.Controls.InfoBar)instance;
            return that.Severity;
        }
        private void set_16_InfoBar_Severity(object instance, object Value)
        {
            var that = (global::Microsoft.UI.Xaml.Controls.InfoBar)instance;
            that.Severity = (global::Microsoft.UI.Xaml.Controls.InfoBarSeverity) Value;
        }
        private object get_17_InfoBar_ActionButton(object instance)
        {
            var that = (global::Microsoft.UI.Xaml.Controls.InfoBar)instance;
            return that.ActionButton;
        }
        private void set_17_InfoBar_ActionButton(object instance, object Value)
        {
            var that = (global::Microsoft.UI.Xaml.Controls.InfoBar)instance;
            that.ActionButton = (global::Microsoft.UI.Xaml.Controls.Primitives.ButtonBase) Value;
        }
        private object get_18_InfoBar_CloseButtonCommand(object instance)
        {
            var that = (global::Microsoft.UI.Xaml.Controls.InfoBar)instance;
            return that.CloseButtonCommand;
        }
        private void set_18_InfoBar_CloseButtonCommand(object instance, object Value)
        {
            var that = (global::Microsoft.UI.Xaml.Controls.InfoBar)instance;
            that.CloseButtonCommand = (global::System.Windows.Input.ICommand) Value;
        }
        private object get_19_InfoBar_CloseButtonCommandParameter(object instance)
        {
            var that = (global::Microsoft.UI.Xaml.Controls.InfoBar)instance;
            return that.CloseButtonCommandParameter;
        }
        private void set_19_InfoBar_CloseButtonCommandParameter(object instance, object Value)
        {
            var that = (global::Microsoft.UI.Xaml.Controls.InfoBar)instance;
            that.CloseButtonCommandParameter = Value;
        }
        private object get_20_InfoBar_CloseButtonStyle(object instance)
        {
            var that = (global::Microsoft.UI.Xaml.Controls.InfoBar)instance;
            return that.CloseButtonStyle;
        }
        private void set_20_InfoBar_CloseButtonStyle(object instance, object Value)
        {
            var that = (global::Microsoft.UI.Xaml.Controls.InfoBar)instance;
            that.CloseButtonStyle = (global::Microsoft.UI.Xaml.Style) Value;
        }
        private object get_21_InfoBar_ContentTemplate(object instance)
        {
            var that = (global::Microsoft.UI.Xaml.Controls.InfoBar)instance;
            return that.ContentTemplate;
        }
        private void set_21_InfoBar_ContentTemplate(object instance, object Value)
        {
            var that = (global::Microsoft.UI.Xaml.Controls.InfoBar)instance;
            that.ContentTemplate = (global::Microsoft.UI.Xaml.DataTemplate) Value;
        }
        private object get_22_InfoBar_IconSource(object instance)
        {
            var that = (global::Microsoft.UI.Xaml.Controls.InfoBar)instance;
            return that.IconSource;
        }
        private void set_22_InfoBar_IconSource(object instance, object Value)
        {
            var that = (global::Microsoft.UI.Xaml.Controls.InfoBar)instance;
            that.IconSource = (global::Microsoft.UI.Xaml.Controls.IconSource) Value;
        }
        private object get_23_InfoBar_IsIconVisible(object instance)
        {
            var that = (global::Microsoft.UI.Xaml.Controls.InfoBar)instance;
            return that.IsIconVisible;
        }
        private void set_23_InfoBar_IsIconVisible(object instance, object Value)
        {
            var that = (global::Microsoft.UI.Xaml.Controls.InfoBar)instance;
            that.IsIconVisible = (global::System.Boolean) Value;
        }
        private object get_24_InfoBar_Message(object instance)
        {
            var that = (global::Microsoft.UI.Xaml.Controls.InfoBar)instance;
            return that.Message;
        }
        private void set_24_InfoBar_Message(object instance, object Value)
        {
            var that = (global::Microsoft.UI.Xaml.Controls.InfoBar)instance;
            that.Message = (global::System.String) Value;
        }
        private object get_25_InfoBar_TemplateSettings(object instance)
        {
            var that = (global::Microsoft.UI.Xaml.Controls.InfoBar)instance;
            return that.TemplateSettings;
        }
        private object get_26_InfoBar_Title(object instance)
        {
            var that = (global::Microsoft.UI.Xaml.Controls.InfoBar)instance;
            return that.Title;
        }
        private void set_26_InfoBar_Title(object instance, object Value)
        {
            var that = (global::Microsoft.UI.Xaml.Controls.InfoBar)instance;
            that.Title = (global::System.String) Value;
        }
        private object get_27_ProgressBar_IsIndeterminate(object instance)
        {
            var that = (global::Microsoft.UI.Xaml.Controls.ProgressBar)instance;
            return that.IsIndeterminate;
        }
        private void set_27_ProgressBar_IsIndeterminate(object instance, object Value)
        {
            var that = (global::Microsoft.UI.Xaml.Controls.ProgressBar)instance;
            that.IsIndeterminate = (global::System.Boolean) Value;
        }
        private object get_28_ProgressBar_ShowError(object instance)
        {
            var that = (global::Microsoft.UI.Xaml.Controls.ProgressBar)instance;
            return that.ShowError;
        }
        private void set_28_ProgressBar_ShowError(object instance, object Value)
        {
            var that = (global::Microsoft.UI.Xaml.Controls.ProgressBar)instance;
            that.ShowError = (global::System.Boolean) Value;
        }
        private object get_29_ProgressBar_ShowPaused(object instance)
        {
            var that = (global::Microsoft.UI.Xaml.Controls.ProgressBar)instance;
            return that.ShowPaused;
        }
        private void set_29_ProgressBar_ShowPaused(object instance, object Value)
        {
            var that = (global::Microsoft.UI.Xaml.Controls.ProgressBar)instance;
            that.ShowPaused = (global::System.Boolean) Value;
        }
        private object get_30_ProgressBar_TemplateSettings(object instance)
        {
            var that = (global::Microsoft.UI.Xaml.Controls.ProgressBar)instance;
            return that.TemplateSettings;
        }
        private object get_31_TreeViewNode_Children(object instance)
        {
            var that = (global::Microsoft.UI.Xaml.Controls.TreeViewNode)instance;
            return that.Children;
        }
        private object get_32_TreeViewNode_Content(object instance)
        {
            var that = (global::Microsoft.UI.Xaml.Controls.TreeViewNode)instance;
            return that.Content;
        }
        private void set_32_TreeViewNode_Content(object instance, object Value)
        {
            var that = (global::Microsoft.UI.Xaml.Controls.TreeViewNode)instance;
            that.Content = Value;
        }
        private object get_33_TreeViewNode_Depth(object instance)
        {
            var that = (global::Microsoft.UI.Xaml.Controls.TreeViewNode)instance;
            return that.Depth;
        }
        private object get_34_TreeViewNode_HasChildren(object instance)
        {
            var that = (global::Microsoft.UI.Xaml.Controls.TreeViewNode)instance;
            return that.HasChildren;
        }
        private object get_35_TreeViewNode_HasUnrealizedChildren(object instance)
        {
            var that = (global::Microsoft.UI.Xaml.Controls.TreeViewNode)instance;
            return that.HasUnrealizedChildren;
        }
        private void set_35_TreeViewNode_HasUnrealizedChildren(object instance, object Value)
        {
            var that = (global::Microsoft.UI.Xaml.Controls.TreeViewNode)instance;
            that.HasUnrealizedChildren = (global::System.Boolean) Value;
        }
        private object get_36_TreeViewNode_IsExpanded(object instance)
        {
            var that = (global::Microsoft.UI.Xaml.Controls.TreeViewNode)instance;
            return that.IsExpanded;
        }
        private void set_36_TreeViewNode_IsExpanded(object instance, object Value)
        {
            var that = (global::Microsoft.UI.Xaml.Controls.TreeViewNode)instance;
            that.IsExpanded = (global::System.Boolean) Value;
        }
        private object get_37_TreeViewNode_Parent(object instance)
        {
            var that = (global::Microsoft.UI.Xaml.Controls.TreeViewNode)instance;
            return that.Parent;
        }

        private global::Microsoft.UI.Xaml.Markup.IXamlMember CreateXamlMember(string longMemberName)
        {
            XamlMember xamlMember = null;
    
            switch (longMemberName)
            {

            case "Microsoft.UI.Xaml.Controls.XamlControlsResources.UseCompactResources":
                {
                    XamlUserType userType = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.XamlControlsResources");
                    xamlMember = new XamlMember(this, "UseCompactResources", "Boolean");
                    xamlMember.SetIsDependencyProperty();
                    xamlMember.Getter = get_0_XamlControlsResources_UseCompactResources;
                    xamlMember.Setter = set_0_XamlControlsResources_UseCompactResources;
                }
                break;
            case "Root.WinUI.Controls.RootTitleBox.IconContent":
                {
                    XamlUserType userType = (XamlUserType)GetXamlTypeByName("Root.WinUI.Controls.RootTitleBox");
                    xamlMember = new XamlMember(this, "IconContent", "Object");
                    xamlMember.SetIsDependencyProperty();
                    xamlMember.Getter = get_1_RootTitleBox_IconContent;
                    xamlMember.Setter = set_1_RootTitleBox_IconContent;
                }
                break;
            case "Root.WinUI.Controls.RootTitleBox.Title":
                {
                    XamlUserType userType = (XamlUserType)GetXamlTypeByName("Root.WinUI.Controls.RootTitleBox");
                    xamlMember = new XamlMember(this, "Title", "String");
                    xamlMember.SetIsDependencyProperty();
                    xamlMember.Getter = get_2_RootTitleBox_Title;
                    xamlMember.Setter = set_2_RootTitleBox_Title;
                }
                break;
            case "Root.WinUI.Controls.RootTitleBox.Subtitle":
                {
                    XamlUserType userType = (XamlUserType)GetXamlTypeByName("Root.WinUI.Controls.RootTitleBox");
                    xamlMember = new XamlMember(this, "Subtitle", "String");
                    xamlMember.SetIsDependencyProperty();
                    xamlMember.Getter = get_3_RootTitleBox_Subtitle;
                    xamlMember.Setter = set_3_RootTitleBox_Subtitle;
                }
                break;
            case "Root.WinUI.Controls.RootTitleBox.ActionContent":
                {
                    XamlUserType userType = (XamlUserType)GetXamlTypeByName("Root.WinUI.Controls.RootTitleBox");
                    xamlMember = new XamlMember(this, "ActionContent", "Object");
                    xamlMember.SetIsDependencyProperty();
                    xamlMember.Getter = get_4_RootTitleBox_ActionContent;
                    xamlMember.Setter = set_4_RootTitleBox_ActionContent;
                }
                break;
            case "Root.WinUI.Controls.RootTitleBox.RightContent":
                {
                    XamlUserType userType = (XamlUserType)GetXamlTypeByName("Root.WinUI.Controls.RootTitleBox");
                    xamlMember = new XamlMember(this, "RightContent", "Object");
                    xamlMember.SetIsDependencyProperty();
                    xamlMember.Getter = get_5_RootTitleBox_RightContent;
                    xamlMember.Setter = set_5_RootTitleBox_RightContent;
                }
                break;
            case "Root.WinUI.Controls.RootTitleBox.FullHeightActionContent":
                {
                    XamlUserType userType = (XamlUserType)GetXamlTypeByName("Root.WinUI.Controls.RootTitleBox");
                    xamlMember = new XamlMember(this, "FullHeightActionContent", "Object");
                    xamlMember.SetIsDependencyProperty();
                    xamlMember.Getter = get_6_RootTitleBox_FullHeightActionContent;
                    xamlMember.Setter = set_6_RootTitleBox_FullHeightActionContent;
                }
                break;
            case "Root.WinUI.Controls.RootTitleBox.FullHeightContent":
                {
                    XamlUserType userType = (XamlUserType)GetXamlTypeByName("Root.WinUI.Controls.RootTitleBox");
                    xamlMember = new XamlMember(this, "FullHeightContent", "Object");
                    xamlMember.SetIsDependencyProperty();
                    xamlMember.Getter = get_7_RootTitleBox_FullHeightContent;
                    xamlMember.Setter = set_7_RootTitleBox_FullHeightContent;
                }
                break;
            case "Root.WinUI.Controls.RootTitleBox.DragRegion":
                {
                    XamlUserType userType = (XamlUserType)GetXamlTypeByName("Root.WinUI.Controls.RootTitleBox");
                    xamlMember = new XamlMember(this, "DragRegion", "Microsoft.UI.Xaml.FrameworkElement");
                    xamlMember.Getter = get_8_RootTitleBox_DragRegion;
                    xamlMember.SetIsReadOnly();
                }
                break;
            case "Root.WinUI.Controls.RootTitleBox.FirstSecondaryButton":
                {
                    XamlUserType userType = (XamlUserType)GetXamlTypeByName("Root.WinUI.Controls.RootTitleBox");
                    xamlMember = new XamlMember(this, "FirstSecondaryButton", "Microsoft.UI.Xaml.Controls.Button");
                    xamlMember.Getter = get_9_RootTitleBox_FirstSecondaryButton;
                    xamlMember.SetIsReadOnly();
                }
                break;
            case "Root.WinUI.Controls.RootTitleBox.SecondSecondaryButton":
                {
                    XamlUserType userType = (XamlUserType)GetXamlTypeByName("Root.WinUI.Controls.RootTitleBox");
                    xamlMember = new XamlMember(this, "SecondSecondaryButton", "Microsoft.UI.Xaml.Controls.Button");
                    xamlMember.Getter = get_10_RootTitleBox_SecondSecondaryButton;
                    xamlMember.SetIsReadOnly();
                }
                break;
            case "Root.WinUI.Controls.RootTitleBox.ThirdSecondaryButton":
                {
                    XamlUserType userType = (XamlUserType)GetXamlTypeByName("Root.WinUI.Controls.RootTitleBox");
                    xamlMember = new XamlMember(this, "ThirdSecondaryButton", "Microsoft.UI.Xaml.Controls.Button");
                    xamlMember.Getter = get_11_RootTitleBox_ThirdSecondaryButton;
                    xamlMember.SetIsReadOnly();
                }
                break;
            case "Root.WinUI.Controls.RootTitleBox.FullHeightButton":
                {
                    XamlUserType userType = (XamlUserType)GetXamlTypeByName("Root.WinUI.Controls.RootTitleBox");
                    xamlMember = new XamlMember(this, "FullHeightButton", "Microsoft.UI.Xaml.Controls.Button");
                    xamlMember.Getter = get_12_RootTitleBox_FullHeightButton;
                    xamlMember.SetIsReadOnly();
                }
                break;
            case "Microsoft.UI.Xaml.Controls.InfoBar.Content":
                {
                    XamlUserType userType = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.InfoBar");
                    xamlMember = new XamlMember(this, "Content", "Object");
                    xamlMember.SetIsDependencyProperty();
                    xamlMember.Getter = get_13_InfoBar_Content;
                    xamlMember.Setter = set_13_InfoBar_Content;
                }
                break;
            case "Microsoft.UI.Xaml.Controls.InfoBar.IsOpen":
                {
                    XamlUserType userType = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.InfoBar");
                    xamlMember = new XamlMember(this, "IsOpen", "Boolean");
                    xamlMember.SetIsDependencyProperty();
                    xamlMember.Getter = get_14_InfoBar_IsOpen;
                    xamlMember.Setter = set_14_InfoBar_IsOpen;
                }
                break;
            case "Microsoft.UI.Xaml.Controls.InfoBar.IsClosable":
                {
                    XamlUserType userType = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.InfoBar");
                    xamlMember = new XamlMember(this, "IsClosable", "Boolean");
                    xamlMember.SetIsDependencyProperty();
                    xamlMember.Getter = get_15_InfoBar_IsClosable;
                    xamlMember.Setter = set_15_InfoBar_IsClosable;
                }
                break;
            case "Microsoft.UI.Xaml.Controls.InfoBar.Severity":
                {
                    XamlUserType userType = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.InfoBar");
                    xamlMember = new XamlMember(this, "Severity", "Microsoft.UI.Xaml.Controls.InfoBarSeverity");
                    xamlMember.SetIsDependencyProperty();
                    xamlMember.Getter = get_16_InfoBar_Severity;
                    xamlMember.Setter = set_16_InfoBar_Severity;
                }
                break;
            case "Microsoft.UI.Xaml.Controls.InfoBar.ActionButton":
                {
                    XamlUserType userType = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.InfoBar");
                    xamlMember = new XamlMember(this, "ActionButton", "Microsoft.UI.Xaml.Controls.Primitives.ButtonBase");
                    xamlMember.SetIsDependencyProperty();
                    xamlMember.Getter = get_17_InfoBar_ActionButton;
                    xamlMember.Setter = set_17_InfoBar_ActionButton;
                }
                break;
            case "Microsoft.UI.Xaml.Controls.InfoBar.CloseButtonCommand":
                {
                    XamlUserType userType = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.InfoBar");
                    xamlMember = new XamlMember(this, "CloseButtonCommand", "System.Windows.Input.ICommand");
                    xamlMember.SetIsDependencyProperty();
                    xamlMember.Getter = get_18_InfoBar_CloseButtonCommand;
                    xamlMember.Setter = set_18_InfoBar_CloseButtonCommand;
                }
                break;
            case "Microsoft.UI.Xaml.Controls.InfoBar.CloseButtonCommandParameter":
                {
                    XamlUserType userType = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.InfoBar");
                    xamlMember = new XamlMember(this, "CloseButtonCommandParameter", "Object");
                    xamlMember.SetIsDependencyProperty();
                    xamlMember.Getter = get_19_InfoBar_CloseButtonCommandParameter;
                    xamlMember.Setter = set_19_InfoBar_CloseButtonCommandParameter;
                }
                break;
            case "Microsoft.UI.Xaml.Controls.InfoBar.CloseButtonStyle":
                {
                    XamlUserType userType = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.InfoBar");
                    xamlMember = new XamlMember(this, "CloseButtonStyle", "Microsoft.UI.Xaml.Style");
                    xamlMember.SetIsDependencyProperty();
                    xamlMember.Getter = get_20_InfoBar_CloseButtonStyle;
                    xamlMember.Setter = set_20_InfoBar_CloseButtonStyle;
                }
                break;
            case "Microsoft.UI.Xaml.Controls.InfoBar.ContentTemplate":
                {
                    XamlUserType userType = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.InfoBar");
                    xamlMember = new XamlMember(this, "ContentTemplate", "Microsoft.UI.Xaml.DataTemplate");
                    xamlMember.SetIsDependencyProperty();
                    xamlMember.Getter = get_21_InfoBar_ContentTemplate;
                    xamlMember.Setter = set_21_InfoBar_ContentTemplate;
                }
                break;
            case "Microsoft.UI.Xaml.Controls.InfoBar.IconSource":
                {
                    XamlUserType userType = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.InfoBar");
                    xamlMember = new XamlMember(this, "IconSource", "Microsoft.UI.Xaml.Controls.IconSource");
                    xamlMember.SetIsDependencyProperty();
                    xamlMember.Getter = get_22_InfoBar_IconSource;
                    xamlMember.Setter = set_22_InfoBar_IconSource;
                }
                break;
            case "Microsoft.UI.Xaml.Controls.InfoBar.IsIconVisible":
                {
                    XamlUserType userType = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.InfoBar");
                    xamlMember = new XamlMember(this, "IsIconVisible", "Boolean");
                    xamlMember.SetIsDependencyProperty();
                    xamlMember.Getter = get_23_InfoBar_IsIconVisible;
                    xamlMember.Setter = set_23_InfoBar_IsIconVisible;
                }
                break;
            case "Microsoft.UI.Xaml.Controls.InfoBar.Message":
                {
                    XamlUserType userType = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.InfoBar");
                    xamlMember = new XamlMember(this, "Message", "String");
                    xamlMember.SetIsDependencyProperty();
                    xamlMember.Getter = get_24_InfoBar_Message;
                    xamlMember.Setter = set_24_InfoBar_Message;
                }
                break;
            case "Microsoft.UI.Xaml.Controls.InfoBar.TemplateSettings":
                {
                    XamlUserType userType = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.InfoBar");
                    xamlMember = new XamlMember(this, "TemplateSettings", "Microsoft.UI.Xaml.Controls.InfoBarTemplateSettings");
                    xamlMember.SetIsDependencyProperty();
                    xamlMember.Getter = get_25_InfoBar_TemplateSettings;
                    xamlMember.SetIsReadOnly();
                }
                break;
            case "Microsoft.UI.Xaml.Controls.InfoBar.Title":
                {
                    XamlUserType userType = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.InfoBar");
                    xamlMember = new XamlMember(this, "Title", "String");
                    xamlMember.SetIsDependencyProperty();
                    xamlMember.Getter = get_26_InfoBar_Title;
                    xamlMember.Setter = set_26_InfoBar_Title;
                }
                break;
            case "Microsoft.UI.Xaml.Controls.ProgressBar.IsIndeterminate":
                {
                    XamlUserType userType = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.ProgressBar");
                    xamlMember = new XamlMember(this, "IsIndeterminate", "Boolean");
                    xamlMember.SetIsDependencyProperty();
                    xamlMember.Getter = get_27_ProgressBar_IsIndeterminate;
                    xamlMember.Setter = set_27_ProgressBar_IsIndeterminate;
                }
                break;
            case "Microsoft.UI.Xaml.Controls.ProgressBar.ShowError":
                {
                    XamlUserType userType = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.ProgressBar");
                    xamlMember = new XamlMember(this, "ShowError", "Boolean");
                    xamlMember.SetIsDependencyProperty();
                    xamlMember.Getter = get_28_ProgressBar_ShowError;
                    xamlMember.Setter = set_28_ProgressBar_ShowError;
                }
                break;
            case "Microsoft.UI.Xaml.Controls.ProgressBar.ShowPaused":
                {
                    XamlUserType userType = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.ProgressBar");
                    xamlMember = new XamlMember(this, "ShowPaused", "Boolean");
                    xamlMember.SetIsDependencyProperty();
                    xamlMember.Getter = get_29_ProgressBar_ShowPaused;
                    xamlMember.Setter = set_29_ProgressBar_ShowPaused;
                }
                break;
            case "Microsoft.UI.Xaml.Controls.ProgressBar.TemplateSettings":
                {
                    XamlUserType userType = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.ProgressBar");
                    xamlMember = new XamlMember(this, "TemplateSettings", "Microsoft.UI.Xaml.Controls.ProgressBarTemplateSettings");
                    xamlMember.Getter = get_30_ProgressBar_TemplateSettings;
                    xamlMember.SetIsReadOnly();
                }
                break;
            case "Microsoft.UI.Xaml.Controls.TreeViewNode.Children":
                {
                    XamlUserType userType = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.TreeViewNode");
                    xamlMember = new XamlMember(this, "Children", "System.Collections.Generic.IList`1<Microsoft.UI.Xaml.Controls.TreeViewNode>");
                    xamlMember.Getter = get_31_TreeViewNode_Children;
                    xamlMember.SetIsReadOnly();
                }
                break;
            case "Microsoft.UI.Xaml.Controls.TreeViewNode.Content":
                {
                    XamlUserType userType = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.TreeViewNode");
                    xamlMember = new XamlMember(this, "Content", "Object");
                    xamlMember.SetIsDependencyProperty();
                    xamlMember.Getter = get_32_TreeViewNode_Content;
                    xamlMember.Setter = set_32_TreeViewNode_Content;
                }
                break;
            case "Microsoft.UI.Xaml.Controls.TreeViewNode.Depth":
                {
                    XamlUserType userType = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.TreeViewNode");
                    xamlMember = new XamlMember(this, "Depth", "Int32");
                    xamlMember.SetIsDependencyProperty();
                    xamlMember.Getter = get_33_TreeViewNode_Depth;
                    xamlMember.SetIsReadOnly();
                }
                break;
            case "Microsoft.UI.Xaml.Controls.TreeViewNode.HasChildren":
                {
                    XamlUserType userType = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.TreeViewNode");
                    xamlMember = new XamlMember(this, "HasChildren", "Boolean");
                    xamlMember.SetIsDependencyProperty();
                    xamlMember.Getter = get_34_TreeViewNode_HasChildren;
                    xamlMember.SetIsReadOnly();
                }
                break;
            case "Microsoft.UI.Xaml.Controls.TreeViewNode.HasUnrealizedChildren":
                {
                    XamlUserType userType = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.TreeViewNode");
                    xamlMember = new XamlMember(this, "HasUnrealizedChildren", "Boolean");
                    xamlMember.Getter = get_35_TreeViewNode_HasUnrealizedChildren;
                    xamlMember.Setter = set_35_TreeViewNode_HasUnrealizedChildren;
                }
                break;
            case "Microsoft.UI.Xaml.Controls.TreeViewNode.IsExpanded":
                {
                    XamlUserType userType = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.TreeViewNode");
                    xamlMember = new XamlMember(this, "IsExpanded", "Boolean");
                    xamlMember.SetIsDependencyProperty();
                    xamlMember.Getter = get_36_TreeViewNode_IsExpanded;
                    xamlMember.Setter = set_36_TreeViewNode_IsExpanded;
                }
                break;
            case "Microsoft.UI.Xaml.Controls.TreeViewNode.Parent":
                {
                    XamlUserType userType = (XamlUserType)GetXamlTypeByName("Microsoft.UI.Xaml.Controls.TreeViewNode");
                    xamlMember = new XamlMember(this, "Parent", "Microsoft.UI.Xaml.Controls.TreeViewNode");
                    xamlMember.Getter = get_37_TreeViewNode_Parent;
                    xamlMember.SetIsReadOnly();
                }
                break;
            }
            return xamlMember;
        }
        private global::System.Collections.Generic.Dictionary<string, global::Microsoft.UI.Xaml.Markup.IXamlType> _xamlTypeCacheByName = new global::System.Collections.Generic.Dictionary<string, global::Microsoft.UI.Xaml.Markup.IXamlType>();
        private global::System.Collections.Generic.Dictionary<global::System.Type, global::Microsoft.UI.Xaml.Markup.IXamlType> _xamlTypeCacheByType = new global::System.Collections.Generic.Dictionary<global::System.Type, global::Microsoft.UI.Xaml.Markup.IXamlType>();
        private global::System.Collections.Generic.Dictionary<string, global::Microsoft.UI.Xaml.Markup.IXamlMember> _xamlMembers = new global::System.Collections.Generic.Dictionary<string, global::Microsoft.UI.Xaml.Markup.IXamlMember>();

        private global::System.Collections.Generic.List<global::Microsoft.UI.Xaml.Markup.IXamlMetadataProvider> OtherProviders
        {
            get
            {
                if (_otherProviders == null)
                {
                    _otherProviders = new global::System.Collections.Generic.List<global::Microsoft.UI.Xaml.Markup.IXamlMetadataProvider>();
                    global::Microsoft.UI.Xaml.Markup.IXamlMetadataProvider xmlnsProvider;
                    xmlnsProvider = new global::Microsoft.UI.Xaml.XamlTypeInfo.XamlControlsXamlMetaDataProvider();
                    _otherProviders.Add(xmlnsProvider);
                    xmlnsProvider = new global::Root.WinUI.root_WinUI_XamlTypeInfo.XamlMetaDataProvider();
                    _otherProviders.Add(xmlnsProvider);
                }
                return _otherProviders;
            }
        }

        private global::Microsoft.UI.Xaml.Markup.IXamlType CheckOtherMetadataProvidersForName(string typeName)
        {
            global::Microsoft.UI.Xaml.Markup.IXamlType xamlType = null;
            // This is the first metadata provider that had a XamlType for this name, but the type was a return-type-only stub.
            // Track it here in case a subsequent provider has a complete type match.
            global::Microsoft.UI.Xaml.Markup.IXamlType returnTypeStub = null;
            foreach(global::Microsoft.UI.Xaml.Markup.IXamlMetadataProvider provider in OtherProviders)
            {
                xamlType = provider.GetXamlType(typeName);
                if(xamlType != null)
                {
                    if (xamlType.IsConstructible)
                    {
                        return xamlType;
                    }
                    returnTypeStub = xamlType;
                }
            }
            return returnTypeStub;
        }

        private global::Microsoft.UI.Xaml.Markup.IXamlType CheckOtherMetadataProvidersForType(global::System.Type type)
        {
            global::Microsoft.UI.Xaml.Markup.IXamlType xamlType = null;
            // This is the first metadata provider that had a XamlType for this type, but it was a return-type-only stub.
            // Track it here in case a subsequent provider has a complete type match.
            global::Microsoft.UI.Xaml.Markup.IXamlType returnTypeStub = null;
            foreach (global::Microsoft.UI.Xaml.Markup.IXamlMetadataProvider provider in OtherProviders)
            {
                xamlType = provider.GetXamlType(type);
                if (xamlType != null)
                {
                    if (xamlType.IsConstructible)
                    {
                        return xamlType;
                    }
                    returnTypeStub = xamlType;
                }
            }
            return returnTypeStub;
        }
    }
}

#pragma warning restore 1591
