/*
 * Records the install and data folder paths during Install, then in Commit grants the built-in
 * Users group Modify rights beneath the data folder. Install stores both paths in the saved-state
 * dictionary under fixed keys, and Commit reads the data path back from it, falling back to a
 * folder under the common application data directory when the key is absent. Rollback and
 * Uninstall only defer to the base class.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Configuration.Install;
using System.IO;
using System.Security.AccessControl;
using System.Security.Principal;

namespace Hyper_V_Suite_Installer
{
    [System.ComponentModel.RunInstaller(true)]
    public class ProductInstaller : Installer
    {
        private IContainer components = null;

        public ProductInstaller()
        {
            InitializeComponent();
        }

        public ProductInstaller(IContainer container)
        {
            container.Add(this);
            InitializeComponent();
        }

        public override void Install(IDictionary stateSaver)
        {
            try {
            var target = Context.Parameters["target"];
            var appdata = Context.Parameters["appdata"];
            // A path with a single leading backslash, such as "\srv\data", has the root "\" and
            // becomes "\\srv\data"; a null value throws here and the empty catch leaves it
            // unchanged.
            try { if (appdata.StartsWith("\\") && Path.IsPathRooted(appdata) && Path.GetPathRoot(appdata) == "\\") appdata = "\\" + appdata; }
            catch { }

            // Adding a key that already exists throws, and the outer catch turns that into an
            // InstallException, though the finally block still runs base.Install.
            stateSaver.Add("ProgramFiles", target);
            stateSaver.Add("ProgramData", appdata);
            }catch (Exception e){
                throw new InstallException(e.Message);
            }finally{
            base.Install(stateSaver);
            }
        }
        public override void Commit(IDictionary savedState)
        {
            try { 
            string dataFolder = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "XPlica2007");
            // This key is written by Install, so it is normally present.
            if (savedState.Contains("ProgramData"))
                dataFolder = (string)savedState["ProgramData"];
            if (Directory.Exists(dataFolder))
            {
                AddDirectorySecurity(dataFolder);
            }
            }catch (Exception e){
                throw new InstallException(e.Message);
            }finally{
            base.Commit(savedState);
            }
        }

        public override void Rollback(IDictionary savedState)
        {
            base.Rollback(savedState);
        }

        public override void Uninstall(IDictionary savedState)
        {
            base.Uninstall(savedState);
        }

        public void AddDirectorySecurity(string folderPath)
        {
            DirectoryInfo dInfo = new DirectoryInfo(folderPath);
            DirectorySecurity dSecurity = dInfo.GetAccessControl();

            // InheritOnly makes the rule apply only to files and subfolders created inside the
            // folder, not to the folder itself.
            FileSystemAccessRule accessRule = new FileSystemAccessRule(
                new SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, null),
                FileSystemRights.Modify, InheritanceFlags.ObjectInherit | InheritanceFlags.ContainerInherit, PropagationFlags.InheritOnly, AccessControlType.Allow);

            dSecurity.AddAccessRule(accessRule);
            // The rule added above changes only the in-memory copy until it is written back here.
            dInfo.SetAccessControl(dSecurity);
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            components = new Container();
        }
    }
}
