using System;
using System.Collections.Generic;
using System.Data;
using JalreTia;
using JalreTia.Managers;
using Telbebex.Nomenclatures;

namespace ScalesModule
{
    // The rest of this partial class, missing from the first commit: the driver list and the send
    // job, written from the helpers in ScalesModule.cs.
    public partial class ScalesModule
    {
        /// <summary>
        /// The scales are programmed through the vendor's uploader, the one driver offered.
        /// </summary>
        private void InitDriverInterface()
        {
            DriversList = new Dictionary<int, string>();
            DriversList.Add(0, "Device Test Tool (ScaleUploader)");
        }

        /// <summary>
        /// Sends every good of the chosen groups to the scales, with the price of the MIPrice
        /// column and, when BoolOption0 is on, the GoodsIDField column as its description.
        /// items.csv holds one good at a time, so the uploader runs once per good.
        /// </summary>
        private void SendDataToERP()
        {
            this.ServerActiveState = ServerActiveState.Processing;
            string groups = this.GoodsGroupsIDList;
            GlobalData.WHPro.LoadGoods();
            int sent = 0;
            foreach (DataRow row in GlobalData.WHPro.goods.NomenclatureDataSet.Tables["goods"].Rows)
            {
                // The group list is comma-wrapped, so ",7," never matches 17.
                if (!groups.Contains("," + row["GroupID"] + ","))
                    continue;
                if (GlobalData.WHPro.goods.Find(Convert.ToInt32(row["ID"])) != INomenclature.SearchResultsType.Found)
                    continue;

                string description = this.BoolOption0 ? Convert.ToString(row[this.GoodsIDField.ToString()]) : "";
                FileItemPrograming(GlobalData.WHPro.goods.Good.Code, GlobalData.WHPro.goods.Good.Name,
                    (int)GlobalData.WHPro.goods.Good.Qtty, Convert.ToDouble(row[this.MIPrice.ToString()]),
                    GlobalData.WHPro.goods.Good.BarCode1, description);
                ScaleItemPrograming();
                sent++;
            }

            if (sent == 0)
                Logger.RegisterMessage(this, "No goods in the selected groups");
            this.ServerActiveState = ServerActiveState.Processing;
        }
    }
}
