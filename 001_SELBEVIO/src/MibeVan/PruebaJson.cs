using System;

namespace MibeVan
{
    public class PruebaJson
    {
        public static string ProbarJson(DevicesViewModel device)
        {
            // Convert this object to a JSON-string
            return Newtonsoft.Json.JsonConvert.SerializeObject(device);
        }

    }
}
