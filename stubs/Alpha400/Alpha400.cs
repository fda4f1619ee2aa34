// Stand-in for the alpha-400 ECR library (namespace Multisoft.alpha400Net), which no registry
// serves. It holds only the members that MultisoftAlphaECROffline calls. The registers
// "plugged in" are those of a state file named by the environment variable ALPHA400_STATE: a JSON
// array of registers, each with its serial number, password, PLU table and journal of receipts
// (see README). The library keeps there what a register is sent (its PLU table) and what it was
// told (its "Log"), rewriting the file after each command.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Multisoft.alpha400Net.Journal;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Newtonsoft.Json.Linq;

namespace Multisoft.alpha400Net
{
    public enum DEPARTMENT_TYPE
    {
        DS_MONEY = 0,
        DS_OPEN_PRICE = 1
    }

    public enum DEPARTMENT_NALOG
    {
        NALOG_0 = 0
    }

    /// <summary>PLU type as the register keeps it; made from a DEPARTMENT_TYPE.</summary>
    public class PluType
    {
        public DEPARTMENT_TYPE Value;

        public bool IsOpenPrice
        {
            get { return Value == DEPARTMENT_TYPE.DS_OPEN_PRICE; }
        }

        public static implicit operator PluType(DEPARTMENT_TYPE value)
        {
            return new PluType { Value = value };
        }
    }

    public class PluRecord
    {
        public string Name { get; set; }
        public int Dept { get; set; }
        public decimal Price { get; set; }
        public DEPARTMENT_NALOG Nalog { get; set; }
        public string BarCode { get; set; }
        public PluType Type { get; set; }

        public PluRecord()
        {
            Name = "";
            BarCode = "";
            Type = DEPARTMENT_TYPE.DS_MONEY;
        }

        /// <summary>The register stores the record's bytes: what it keeps is a copy.</summary>
        public PluRecord Copy()
        {
            return new PluRecord { Name = Name, Dept = Dept, Price = Price, Nalog = Nalog, BarCode = BarCode, Type = new PluType { Value = Type.Value } };
        }
    }

    /// <summary>The PC-side copy of the register's PLU table, looked up by barcode.</summary>
    public class PluCollection : List<PluRecord>
    {
        public PluRecord this[string barCode]
        {
            get { return this.FirstOrDefault(p => p.BarCode == barCode); }
        }

        public new void Add(PluRecord record)
        {
            base.Add(record.Copy());
        }
    }

    /// <summary>The register's own memory: serial number, password, PLU table and journal, and what it was told.</summary>
    public class EcrMemory
    {
        public string SerialNum;
        public string Password = "000400";
        public List<PluRecord> Plu = new List<PluRecord>();
        public List<Receipt> Receipts = new List<Receipt>();
        public List<string> Log = new List<string>();

        public EcrMemory(string serialNum)
        {
            SerialNum = serialNum;
        }

        private static readonly JsonSerializerSettings Format = new JsonSerializerSettings
        {
            Converters = { new StringEnumConverter(), new ItemConverter() },
            Formatting = Formatting.Indented
        };

        /// <summary>The registers of the state file named by ALPHA400_STATE; none without one.</summary>
        public static List<EcrMemory> Load()
        {
            string path = Environment.GetEnvironmentVariable("ALPHA400_STATE");
            if (string.IsNullOrEmpty(path) || !File.Exists(path))
                return new List<EcrMemory>();
            lock (Format)
                return JsonConvert.DeserializeObject<List<EcrMemory>>(File.ReadAllText(path), Format) ?? new List<EcrMemory>();
        }

        /// <summary>Notes what the register was told and writes it back over its entry of the state file.</summary>
        public void Save(string told)
        {
            Log.Add(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + " " + told);
            string path = Environment.GetEnvironmentVariable("ALPHA400_STATE");
            if (string.IsNullOrEmpty(path))
                return;
            lock (Format)
            {
                List<EcrMemory> all = File.Exists(path) ? JsonConvert.DeserializeObject<List<EcrMemory>>(File.ReadAllText(path), Format) : new List<EcrMemory>();
                int i = all.FindIndex(m => m.SerialNum == SerialNum);
                if (i < 0)
                    all.Add(this);
                else
                    all[i] = this;
                File.WriteAllText(path, JsonConvert.SerializeObject(all, Format));
            }
        }

        /// <summary>A journal line with a PLU record is a PLU sale (with its count); any other is a plain item.</summary>
        private class ItemConverter : JsonConverter
        {
            public override bool CanWrite { get { return false; } }

            public override bool CanConvert(Type objectType)
            {
                return objectType == typeof(ReceiptItem);
            }

            public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
            {
                JObject item = JObject.Load(reader);
                ReceiptItem result = item["PluRec"] != null ? new ReceiptItemSellPluCount() : new ReceiptItem();
                serializer.Populate(item.CreateReader(), result);
                return result;
            }

            public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
            {
                throw new NotSupportedException();
            }
        }
    }

    public class DeviceInfo
    {
        public EcrMemory Memory;
    }

    public class EcrExplorer
    {
        public List<DeviceInfo> GetDevices()
        {
            return EcrMemory.Load().Select(m => new DeviceInfo { Memory = m }).ToList();
        }

        public EcrDevice CreateInstance(DeviceInfo deviceInfo)
        {
            return new EcrDevice(deviceInfo.Memory);
        }
    }

    public class EcrDevice
    {
        private readonly EcrMemory memory;
        private bool open;

        public string Password { get; set; }
        public bool IsBusy { get { return false; } }
        public PluCollection EcrPLU { get; private set; }
        public EcrJournal EcrJournal { get; private set; }

        public EcrDevice(EcrMemory memory)
        {
            this.memory = memory;
        }

        public string SerialNum
        {
            get { return memory.SerialNum; }
        }

        public void Open()
        {
            if (Password != memory.Password)
            {
                memory.Save("open refused: wrong password");
                throw new UnauthorizedAccessException("ECR " + memory.SerialNum + ": wrong password");
            }
            open = true;
        }

        public void Close()
        {
            open = false;
        }

        private void CheckOpen()
        {
            if (!open)
                throw new InvalidOperationException("ECR " + memory.SerialNum + " is not open");
        }

        public PluRecord AllocatePLURecord()
        {
            return new PluRecord();
        }

        public void ReadPLU()
        {
            CheckOpen();
            EcrPLU = new PluCollection();
            lock (memory)
                foreach (PluRecord p in memory.Plu)
                    EcrPLU.Add(p);
        }

        public void WritePLU()
        {
            CheckOpen();
            lock (memory)
            {
                memory.Plu = EcrPLU.Select(p => p.Copy()).ToList();
                memory.Save("PLU table written: " + memory.Plu.Count + " records");
            }
        }

        public void ReadJournal()
        {
            CheckOpen();
            lock (memory)
            {
                EcrJournal = new EcrJournal { Receipts = memory.Receipts.ToList() };
                memory.Save("journal read: " + memory.Receipts.Count + " receipts");
            }
        }
    }
}

namespace Multisoft.alpha400Net.Journal
{
    public enum ReceiptTypeEnum
    {
        RECEIPT_1 = 1,
        RECEIPT_14 = 14
    }

    public enum ReceiptFlagsEnum
    {
        FL_NONE = 0,
        FL_REFUND = 1
    }

    public enum ItemTypeEnum
    {
        ITEM_1 = 1, ITEM_2, ITEM_3, ITEM_4, ITEM_5, ITEM_6, ITEM_7, ITEM_8,
        ITEM_9, ITEM_10, ITEM_11, ITEM_12, ITEM_13, ITEM_14, ITEM_15
    }

    public enum ItemFlagsEnum
    {
        FL_NONE = 0,
        FL_RECALLED2 = 1,
        FL_2RECALLED = 2
    }

    public class EcrJournal
    {
        public List<Receipt> Receipts = new List<Receipt>();
    }

    public class ReceiptType
    {
        public ReceiptTypeEnum Type;
        public ReceiptFlagsEnum Flags;
    }

    public class Receipt
    {
        public int Number;
        public DateTime Date;
        public ReceiptType Type = new ReceiptType();
        public List<ReceiptItem> Items = new List<ReceiptItem>();
    }

    public class ItemType
    {
        public ItemTypeEnum Type;
        public ItemFlagsEnum Flags;
        public bool IsPLU;
    }

    public class ReceiptItem
    {
        public ItemType Type = new ItemType();
    }

    public class ReceiptItemSellPlu : ReceiptItem
    {
        public PluRecord PluRec;
        public decimal Cost;
    }

    public class ReceiptItemSellPluCount : ReceiptItemSellPlu
    {
        public decimal Count;
    }
}
