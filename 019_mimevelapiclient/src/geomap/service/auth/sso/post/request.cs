using System.ComponentModel.DataAnnotations;
using mimevel.apiclient.geomap.service.auth.sso.post;

namespace mimevel.apiclient.geomap.service.auth.sso.post
{
    /// <summary>
    /// Single sign-on request. Members marked Required must be set; partner and partnerSecret are
    /// filled in by the client.
    /// </summary>
    public class Request
    {
        /// <summary>
        /// identifier of the service provider
        /// </summary>
        [Required]
        public string partner { get; set; }

        /// <summary>
        /// password of the service provider
        /// </summary>
        [Required]
        public string partnerSecret { get; set; }

        /// <summary>
        /// Identifies the user at the partner.
        /// </summary>
        [Required]
        public string identifier { get; set; }

        /// <summary>
        /// will be added to the redirect URL for the location feature
        /// </summary>
        public Location redirectToLocation { get; set; }

        /// <summary>
        /// first name of the user - optional
        /// </summary>
        public string firstname { get; set; }

        /// <summary>
        /// url parameter for redirection to module. Bsp.: &lt;redirectUri&gt;/?selectedLayer=&lt;moduleId&gt;
        /// </summary>
        public string redirectToSection { get; set; }

        /// <summary> 
        /// lizenz die fuer den user angelegt wird wenn er noch nicht vorhanden ist
        /// </summary>
        internal string license { get; set; }

        /// <summary>
        /// Latitude and longitude in degrees, as doubles.
        /// </summary>
        public class Location
        {
            public double lat { get; set; }
            public double lon { get; set; }
        }
    }
}
