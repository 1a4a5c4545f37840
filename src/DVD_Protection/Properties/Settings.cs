using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Configuration;
using System.Diagnostics;
using System.Runtime.CompilerServices;

namespace DVD_Protection.Properties {
   [GeneratedCode("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "10.0.0.0")]
   internal sealed class Settings : ApplicationSettingsBase {
      private static Settings defaultInstance;

      public static Settings Default {
         [MethodImpl(MethodImplOptions.NoInlining)]
         get { return defaultInstance; }
      }

      [DefaultSettingValue("0"), UserScopedSetting, DebuggerNonUserCode]
      public int SelectLanguage {
         [MethodImpl(MethodImplOptions.NoInlining)]
         get { return (int)this["SelectLanguage"]; }
         [MethodImpl(MethodImplOptions.NoInlining)]
         set { this["SelectLanguage"] = value; }
      }

      [DefaultSettingValue(""), UserScopedSetting, DebuggerNonUserCode]
      public string SourceIniDir {
         [MethodImpl(MethodImplOptions.NoInlining)]
         get { return (string)this["SourceIniDir"]; }
         [MethodImpl(MethodImplOptions.NoInlining)]
         set { this["SourceIniDir"] = value; }
      }

      [UserScopedSetting, DebuggerNonUserCode, DefaultSettingValue("")]
      public string DestinationIniDir {
         [MethodImpl(MethodImplOptions.NoInlining)]
         get { return (string)this["DestinationIniDir"]; }
         [MethodImpl(MethodImplOptions.NoInlining)]
         set { this["DestinationIniDir"] = value; }
      }

      [UserScopedSetting, DebuggerNonUserCode, DefaultSettingValue("False")]
      public bool BDmessage_dontask {
         [MethodImpl(MethodImplOptions.NoInlining)]
         get { return (bool)this["BDmessage_dontask"]; }
         [MethodImpl(MethodImplOptions.NoInlining)]
         set { this["BDmessage_dontask"] = value; }
      }

      [DefaultSettingValue(""), UserScopedSetting, DebuggerNonUserCode]
      public string SelectedWriter {
         [MethodImpl(MethodImplOptions.NoInlining)]
         get { return (string)this["SelectedWriter"]; }
         [MethodImpl(MethodImplOptions.NoInlining)]
         set { this["SelectedWriter"] = value; }
      }

      [UserScopedSetting, DebuggerNonUserCode, DefaultSettingValue("")]
      public string DVDWriteSpeed {
         [MethodImpl(MethodImplOptions.NoInlining)]
         get { return (string)this["DVDWriteSpeed"]; }
         [MethodImpl(MethodImplOptions.NoInlining)]
         set { this["DVDWriteSpeed"] = value; }
      }

      [UserScopedSetting, DefaultSettingValue(""), DebuggerNonUserCode]
      public string BDWriteSpeed {
         [MethodImpl(MethodImplOptions.NoInlining)]
         get { return (string)this["BDWriteSpeed"]; }
         [MethodImpl(MethodImplOptions.NoInlining)]
         set { this["BDWriteSpeed"] = value; }
      }

      [UserScopedSetting, DefaultSettingValue("False"), DebuggerNonUserCode]
      public bool isVerifyDisc {
         [MethodImpl(MethodImplOptions.NoInlining)]
         get { return (bool)this["isVerifyDisc"]; }
         [MethodImpl(MethodImplOptions.NoInlining)]
         set { this["isVerifyDisc"] = value; }
      }

      [DefaultSettingValue("True"), DebuggerNonUserCode, UserScopedSetting]
      public bool isEjectDisc {
         [MethodImpl(MethodImplOptions.NoInlining)]
         get { return (bool)this["isEjectDisc"]; }
         [MethodImpl(MethodImplOptions.NoInlining)]
         set { this["isEjectDisc"] = value; }
      }

      [DebuggerNonUserCode, UserScopedSetting, DefaultSettingValue("")]
      public string DVDDLWriteSpeed {
         [MethodImpl(MethodImplOptions.NoInlining)]
         get { return (string)this["DVDDLWriteSpeed"]; }
         [MethodImpl(MethodImplOptions.NoInlining)]
         set { this["DVDDLWriteSpeed"] = value; }
      }

      [DebuggerNonUserCode, UserScopedSetting, DefaultSettingValue("")]
      public string BDDLWriteSpeed {
         [MethodImpl(MethodImplOptions.NoInlining)]
         get { return (string)this["BDDLWriteSpeed"]; }
         [MethodImpl(MethodImplOptions.NoInlining)]
         set { this["BDDLWriteSpeed"] = value; }
      }

      [MethodImpl(MethodImplOptions.NoInlining)]
      public Settings() {
      }

      [MethodImpl(MethodImplOptions.NoInlining)]
      private void SettingChangingEventHandler(object sender, SettingChangingEventArgs e) {
      }

      [MethodImpl(MethodImplOptions.NoInlining)]
      private void SettingsSavingEventHandler(object sender, CancelEventArgs e) {
      }

      [MethodImpl(MethodImplOptions.NoInlining)]
      static Settings() {
         defaultInstance = (Settings)Synchronized(new Settings());
      }
   }
}
