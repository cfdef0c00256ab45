/*
 * Reads a kill number and a weight from a Sastek barcode, chosen by its trimmed length: 16
 * characters or at least 39. Any other length leaves Result false. Weights are stored in tenths
 * and, where applied, reduced by the weight-loss percentage, which defaults to "2.7".
 */
namespace Valtatia.PCS.Mobile.Helpers.Barcode
{
    public class SastekParser
    {
        public bool Result { get; }
        public string KillNumber { get; }
        public decimal Weight { get; }

        public SastekParser(string strData, string strBatchSastekBarcodeWeightLoss = "2.7")
        {
            Result = false;

            int intDataLength = strData.Trim().Length;
            decimal barcodeWeightLostPercentage = Converters.ConvertToDecimal(strBatchSastekBarcodeWeightLoss);

            //41,42,44,46,54
            //0320281811020001603735881------04593----0
            //0320281920300001603653422------04104----0
            //320281923290001603707050------х03920----42
            if (intDataLength == 16)     //Sastek 041 045 only
            {
                // For "4112345001231234": the kill number is "123" + "4112345", the weight digits
                // "1234" give 123.4, and the product code is 41.
                KillNumber = strData.Substring(9, 3) + strData.Substring(0, 7);
                string strProductCode = strData.Substring(0, 2);
                //Next 4 digits weight
                //Sastek 041 & 045 - 41,42,44,46,54
                if (strProductCode == "41" || strProductCode == "42" ||
                    strProductCode == "44" || strProductCode == "46" ||
                    strProductCode == "54")
                {
                    // Weight loss applies only to product codes 41, 42, 44, 46 and 54. With 2.7%,
                    // 123.4 × 97.3 / 100 = 120.0682, which formats to "120.1".
                    Weight = Converters.ConvertToDecimal(((Converters.ConvertToDecimal(strData.Trim().Substring(12, 4)) / 10) * (100 - barcodeWeightLostPercentage) / 100).ToString("0.0"));
                }
                else
                {
                    Weight = Converters.ConvertToDecimal((Converters.ConvertToDecimal(strData.Trim().Substring(12, 4)) / 10).ToString("0.0"));
                }
                Result = true;
                return;
            }
            if (intDataLength >= 39)  //Sastek 364 etc ...
            {
                // Kill number is characters 28–33 plus everything from 36 onward. The six weight
                // digits at 20–25 are tenths, and the loss is always applied: "000250" gives 25.0
                // × 0.973 = 24.325, which becomes 24.3.
                KillNumber = strData.Trim().Substring(28, 6) + strData.Trim().Substring(36);
                //Next 6 digits weight
                Weight = Converters.ConvertToDecimal(((Converters.ConvertToDecimal(strData.Trim().Substring(20, 6)) / 10) * (100 - barcodeWeightLostPercentage) / 100).ToString("0.0"));
                Result = true;
                return;
            }
            Result = false;
        }
    }
}
