// Stand-in for ScaleUploader.exe, the scales vendor's uploader in "%ProgramData%\Telbebex\Device
// Test Tool", which can't be had. Run as "ScaleUploader.exe <server name>", it reads items.csv
// beside itself (code;name;qtty;price;barcode;description;) and keeps what it would send to the
// scale: the scale's PLU memory in scale-plu.csv (one line per code, a later upload of a code
// replacing the earlier one) and a line per run in uploads.log.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

class ScaleUploader
{
    static int Main(string[] args)
    {
        string folder = AppDomain.CurrentDomain.BaseDirectory;
        string items = Path.Combine(folder, "items.csv");
        string memory = Path.Combine(folder, "scale-plu.csv");
        string server = args.Length > 0 ? string.Join(" ", args) : "";
        if (!File.Exists(items))
        {
            File.AppendAllText(Path.Combine(folder, "uploads.log"), server + ";no items.csv" + Environment.NewLine);
            return 1;
        }

        var plu = new List<string>(File.Exists(memory) ? File.ReadAllLines(memory) : new string[0]);
        int count = 0;
        foreach (string line in File.ReadAllLines(items))
        {
            if (line.Trim().Length == 0) continue;
            string code = line.Split(';')[0];
            plu.RemoveAll(l => l.Split(';')[0] == code);
            plu.Add(line);
            count++;
        }
        File.WriteAllLines(memory, plu.ToArray());
        File.AppendAllText(Path.Combine(folder, "uploads.log"), server + ";" + count + Environment.NewLine);
        return 0;
    }
}
