/*
 * Exposes basic Windows file-system operations, treating directories as containers and files as
 * contents, and mostly passes each call straight to System.IO. The move methods can clear a file's
 * or directory's attributes before moving it and put the saved attributes back at the new location
 * afterwards. The only instance state is the fixed description text.
 */
using System;

namespace PrideTro.Search
{
    public class Container
    {
        /// <summary>
        /// Returned unchanged by Description; nothing in this class ever changes it.
        /// </summary>
        private string strContainer = "Windows";

        public string Description
        {
            get
            {
                return strContainer;
            }
        }
        public bool ContainerExists(string Path)
        {
            return System.IO.Directory.Exists(Path);
        }
        public bool ContentExists(string Path)
        {
            return System.IO.File.Exists(Path);
        }
        public void CreateContainer(string Path)
        {
            System.IO.Directory.CreateDirectory(Path);
        }
        public void CopyContent(string Path, string NewPath, bool Overwrite)
        {
            System.IO.File.Copy(Path, NewPath, Overwrite);
        }
        public void MoveContent(string Path, string NewPath, bool RemoveProtection)
        {
            // The attributes are captured before ClearAttributes resets them to Normal, so the
            // original flags can be reapplied after the move.
            if (RemoveProtection)
            {
                System.IO.FileAttributes Attributes;
                System.IO.FileInfo oFile = new System.IO.FileInfo(Path);
                Attributes = oFile.Attributes;
                ClearAttributes(Path);
                // FileInfo.MoveTo updates oFile to the new path, so the next line sets attributes
                // on the moved file, not the old path.
                oFile.MoveTo(NewPath);
                oFile.Attributes = Attributes;
            }
            else
            {
                System.IO.File.Move(Path, NewPath);
            }
        }
        public void MoveContainer(string Path, string NewPath, bool RemoveProtection)
        {
            // Attributes are saved before being cleared and are restored after both moves, since
            // DirectoryInfo.MoveTo repoints oDir to its latest location.
            System.IO.FileAttributes Attributes;
            System.IO.DirectoryInfo oDir = new System.IO.DirectoryInfo(Path);
            Attributes = oDir.Attributes;
            ClearAttributes(Path);
            int i = 0;
            // Finds the first free numbered name: if NewPath0 and NewPath1 exist, i ends at 2 and
            // the directory passes through NewPath2 before its final move to NewPath.
            while (ContainerExists(NewPath + i.ToString()))
            {
                i++;
            }
            oDir.MoveTo(NewPath + i.ToString());
            oDir.MoveTo(NewPath);
            oDir.Attributes = Attributes;

        }
        public void DeleteContainer(string Path, bool Recursive)
        {
            System.IO.Directory.Delete(Path, Recursive);
        }
        public void DeleteContent(string Path)
        {
            System.IO.File.Delete(Path);
        }
        public string[] GetContainers(string Path)
        {
            return System.IO.Directory.GetDirectories(Path);
        }
        public string[] GetContents(string Path, string Filter, bool Recurse)
        {
            if (Recurse)
            {
                // With Recurse, Filter is matched in Path and in every subdirectory beneath it.
                return System.IO.Directory.GetFiles(Path, Filter, System.IO.SearchOption.AllDirectories);
            }
            else
            {
                return System.IO.Directory.GetFiles(Path, Filter);
            }
        }
        public void ClearAttributes(string Path)
        {
            System.IO.File.SetAttributes(Path, System.IO.FileAttributes.Normal);
        }
        public bool TestContentCreate(string Path)
        {
            try
            {
                // Success means a file named pwt could be created directly inside Path; any
                // exception gives false, and a created file stays in place.
                System.IO.FileStream oStream = System.IO.File.Create(Path + @"\pwt");
                oStream.Close();
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }
        public Byte[] GetContentBegin(string Path)
        {
            // A new array starts zeroed, so for a file shorter than seven bytes the unread tail
            // stays zero.
            Byte[] bytArray = new Byte[7];
            // FileShare.Read lets other readers keep the file open while these bytes are read.
            System.IO.FileStream oFile = new System.IO.FileStream(Path, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read);
            oFile.Read(bytArray, 0, 7);
            oFile.Close();
            return bytArray;
        }
        public bool IsReadOnly(string Path)
        {
            System.IO.FileInfo oFile = new System.IO.FileInfo(Path);
            return oFile.IsReadOnly;
        }
        public object GetContentAttributes(string Path)
        {
            return System.IO.File.GetAttributes(Path);
        }
        public void SetContentAttributes(string Path, System.IO.FileAttributes obj)
        {
            System.IO.File.SetAttributes(Path, obj);
        }
        public object GetContainerAttributes(string Path)
        {
            System.IO.DirectoryInfo oDir = new System.IO.DirectoryInfo(Path);
            return oDir.Attributes;
        }
        public void SetContainerAttributes(string Path,object obj)
        {
            System.IO.DirectoryInfo oDir = new System.IO.DirectoryInfo(Path);
            oDir.Attributes = (System.IO.FileAttributes)obj;
        }
    }
}
