// Stand-in for the helper library's small utilities.
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace HomeSeerUtil.Util
{
    public static class Comparisons
    {
        /// <summary>True when both hold the same items the same number of times, in any order.</summary>
        public static bool IsEqual(ICollection a, ICollection b)
        {
            if (a == null || b == null) return a == null && b == null;
            if (a.Count != b.Count) return false;
            var left = a.Cast<object>().GroupBy(x => x).ToDictionary(g => g.Key ?? "", g => g.Count());
            foreach (var g in b.Cast<object>().GroupBy(x => x))
                if (!left.TryGetValue(g.Key ?? "", out int n) || n != g.Count()) return false;
            return true;
        }
    }

    public static class Utils
    {
        /// <summary>Copies a folder and everything below it; existing files are replaced only with overwrite.</summary>
        public static void CopyDirectory(string source, string target, bool overwrite)
        {
            Directory.CreateDirectory(target);
            foreach (var f in Directory.GetFiles(source))
            {
                string dest = Path.Combine(target, Path.GetFileName(f));
                if (overwrite || !File.Exists(dest)) File.Copy(f, dest, overwrite);
            }
            foreach (var d in Directory.GetDirectories(source))
                CopyDirectory(d, Path.Combine(target, Path.GetFileName(d)), overwrite);
        }
    }
}
