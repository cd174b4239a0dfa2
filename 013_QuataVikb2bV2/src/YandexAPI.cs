/*
 * Geocodes a free-text address through the Yandex Maps geocoder and flattens the answer. GEOCode
 * builds a GET URL containing the escaped address, sends it with B2BClient's static request
 * helpers, and deserializes the JSON into the nested classes below, which mirror the response tree
 * from response down to GeoObject. GetGeoinfo calls GEOCode, walks each feature member, copies the
 * name and description, and parses the space-separated coordinate strings into doubles for the
 * point and the bounding box. Error responses go to B2BClient.HandleError, and a failure with no
 * response rethrows the original exception.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Net;
using System.Text;

namespace QuataVik.b2b.V2
{
    public static class YandexAPI
    {
        /// <summary>
        /// Returns one GeoLocationInfo per feature member, in response order; an empty feature list
        /// gives an empty list. The path Response.GeoObjectCollectionInner.FeatureMember must be
        /// non-null for the loop to run.
        /// </summary>
        public static List<GeoLocationInfo> GetGeoinfo(string address)
        {
            GeoCodeResponse response = YandexAPI.GEOCode(address);
            List<GeoLocationInfo> result = new List<GeoLocationInfo>();

            foreach (GeoObjectInner item in response.Response.GeoObjectCollectionInner.FeatureMember)
            {
                GeoLocationInfo geoLocationInfo = new GeoLocationInfo()
                {
                    Description = item.GeoObject.Description,
                    Name = item.GeoObject.Name,
                };

                // Pos holds longitude first, then latitude, separated by a space: "44.5 40.1"
                // gives Longitude 44.5 and Latitude 40.1.
                string pos = item.GeoObject.Point.Pos;
                
                // A blank position leaves both coordinates at their default of 0.
                if (!string.IsNullOrWhiteSpace(pos))
                {
                    string[] coordinates = pos.Split(' ');
                    // InvariantCulture makes '.' the decimal separator whatever the machine's
                    // culture.
                    geoLocationInfo.Longitude = double.Parse(coordinates[0], CultureInfo.InvariantCulture);
                    geoLocationInfo.Latitude = double.Parse(coordinates[1], CultureInfo.InvariantCulture);
                }

                // The bounding box is optional; without it, all four corner fields stay 0.
                if (item.GeoObject.BoundedBy != null
                    && item.GeoObject.BoundedBy.Envelope != null)
                {
                    Envelope envelope = item.GeoObject.BoundedBy.Envelope;

                    // Corners use the same longitude-then-latitude order as Pos.
                    string[] coordinates = envelope.UpperCorner.Split(' ');
                    geoLocationInfo.UpperCornerLongitude = double.Parse(coordinates[0], CultureInfo.InvariantCulture);
                    geoLocationInfo.UpperCornerLatitude = double.Parse(coordinates[1], CultureInfo.InvariantCulture);

                    coordinates = envelope.LowerCorner.Split(' ');
                    geoLocationInfo.LowerCornerLongitude = double.Parse(coordinates[0], CultureInfo.InvariantCulture);
                    geoLocationInfo.LowerCornerLatitude = double.Parse(coordinates[1], CultureInfo.InvariantCulture);
                }

                result.Add(geoLocationInfo);
            }
            return result;
        }

        /// <summary>
        /// Sends one GET and returns the raw deserialized tree; GetGeoinfo is the caller that
        /// flattens it.
        /// </summary>
        public static GeoCodeResponse GEOCode(string address)
        {
            StringBuilder url = new StringBuilder("https://geocode-maps.yandex.ru/1.x/");

            // Fixed parameters come first and the address is appended last. EscapeDataString
            // percent-encodes spaces, commas and non-ASCII letters, and it throws if the address
            // is null.
            url.Append("?format=json&lang=hy_AM&geocode=");
            url.Append(Uri.EscapeDataString(address));

            HttpWebRequest request = B2BClient.CreateRequest("GET", url.ToString(), "", null);
            HttpWebResponse response = null;
            try
            {
                // HttpWebRequest throws WebException for error status codes as well as for network
                // failures.
                response = (HttpWebResponse)request.GetResponse();
            }
            catch (WebException ex)
            {
                // No response means a transport-level failure, so the original exception is
                // rethrown as it is.
                if (ex.Response == null)
                    throw;
                // For a server error response, HandleError receives the response.
                B2BClient.HandleError((HttpWebResponse)ex.Response);
            }
            // The using block disposes the response after deserialization, even when
            // HandleWebResponse throws.
            using (response)
            {
                return B2BClient.HandleWebResponse<GeoCodeResponse>(response);
            }
        }

        /// <summary>
        /// The root of the JSON tree: response, then GeoObjectCollection, then featureMember, then
        /// GeoObject.
        /// </summary>
        public class GeoCodeResponse
        {
            [JsonProperty("response")]
            public GeoObjectCollection Response { get; set; }
        }

        public class GeoObjectCollection
        {
            [JsonProperty("GeoObjectCollection")]
            public GeoObjectCollectionInner GeoObjectCollectionInner { get; set; }
        }

        public class GeoObjectCollectionInner
        {
            [JsonProperty("metaDataProperty")]
            public MetaDataProperty MetaDataProperty { get; set; }

            [JsonProperty("featureMember")]
            public List<GeoObjectInner> FeatureMember { get; set; }
        }

        public class GeoObjectInner
        {
            [JsonProperty("GeoObject")]
            public GeoObject GeoObject { get; set; }
        }

        public class GeoObject
        {
            /// <summary>
            /// Typed as object, so Newtonsoft keeps whatever JSON is here as a JObject with no
            /// fixed shape.
            /// </summary>
            [JsonProperty("metaDataProperty")]
            public object MetaDataProperty { get; set; }

            [JsonProperty("description")]
            public string Description { get; set; }

            [JsonProperty("name")]
            public string Name { get; set; }

            [JsonProperty("boundedBy")]
            public BoundedByEnvelope BoundedBy { get; set; }

            [JsonProperty("Point")]
            public Point Point { get; set; }
        }

        public class BoundedByEnvelope
        {
            [JsonProperty("Envelope")]
            public Envelope Envelope { get; set; }
        }

        /// <summary>
        /// Both corners stay as raw "lon lat" strings; GetGeoinfo splits and parses them.
        /// </summary>
        public class Envelope
        {
            [JsonProperty("lowerCorner")]
            public string LowerCorner { get; set; }

            [JsonProperty("upperCorner")]
            public string UpperCorner { get; set; }
        }

        public class Point
        {
            [JsonProperty("pos")]
            public string Pos { get; set; }
        }

        public class MetaDataProperty
        {
            [JsonProperty("GeocoderResponseMetaData")]
            public GeocoderResponseMetaData GeocoderResponseMetaData { get; set; }
        }

        public class GeocoderResponseMetaData
        {
            [JsonProperty("request")]
            public string Request { get; set; }

            /// <summary>
            /// Found and Results are deserialized but not read by GetGeoinfo.
            /// </summary>
            [JsonProperty("found")]
            public int Found { get; set; }

            [JsonProperty("results")]
            public int Results { get; set; }
        }

        /// <summary>
        /// Flat output of GetGeoinfo. Any coordinate missing from the response keeps its default of
        /// 0.
        /// </summary>
        public class GeoLocationInfo
        {
            public string Description { get; set; }
            public string Name { get; set; }
            public double Latitude { get; set; }
            public double Longitude { get; set; }
            public double UpperCornerLatitude { get; set; }
            public double UpperCornerLongitude { get; set; }
            public double LowerCornerLatitude { get; set; }
            public double LowerCornerLongitude { get; set; }
        }
    }
}
