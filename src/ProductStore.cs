using System;

namespace PosSync
{
    /// <summary>
    /// The PRODUCT_STORE column that the closed-store check reads.
    /// </summary>
    public class ProductStore
    {
        public DateTime STORE_CLOSETIME { get; set; }
    }
}
