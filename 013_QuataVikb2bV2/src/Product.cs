/*
 * A product with its owning actor, codes, units of measure and service or attachment flags. It is
 * also identified by a Guid alongside the integer Id.
 */
using System;
using System.Collections.Generic;

namespace QuataVik.b2b.V2
{
    public class Product
    {
        public int Id { get; set; }

        public IdName Actor { get; set; }

        public string Code { get; set; }

        public string Name { get; set; }

        public string FullName { get; set; }

        /// <summary>
        /// This is only filled when the request asks for units.
        /// </summary>
        public List<Unit> Units { get; set; }

        public bool IsService { get; set; }

        public bool HasAttachment { get; set; }

        public Guid Guid { get; set; }
    }
}
