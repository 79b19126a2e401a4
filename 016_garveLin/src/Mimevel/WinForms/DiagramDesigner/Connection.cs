/*
 * Holds one connection as plain string fields plus an AdditionalFields dictionary, with typed
 * properties that read and write fixed keys in that dictionary through mdCommonTypes conversions.
 * Clone builds a new Connection and a new dictionary, so later adds or removals on the copy's
 * dictionary leave the source's untouched, while the stored values and eAgenturObject are shared
 * references.
 */
using System;
using System.Collections.Generic;
using mimevel.common;

namespace Mimevel.WinForms.DiagramDesigner
{
    public class Connection : IProcessItem
    {

    
        public string Key;
        public string ID;
        public string Name;
        public string TargetStateID;
        public string RecipientClass;

        public string Type;
        public string Value;
        public string Parameter;
        public string AllowedAttributes;
        public string DesignerHints;
        public object eAgenturObject;
        /// <summary>
        /// Clone copies the fields assigned below one by one and refills the copy's own dictionary;
        /// since the source keys come from a Dictionary, the Add calls cannot hit a duplicate key.
        /// </summary>
        internal Connection Clone()
        {
            Connection X = new Connection();

            X.Key = Key;
            X.Name = Name;
            X.TargetStateID = TargetStateID;
            X.RecipientClass = RecipientClass;
            X.AllowedAttributes = AllowedAttributes;
            X.Type = Type;
            X.Value = Value;
            X.Parameter = Parameter;
            X.DesignerHints = DesignerHints;
            foreach( KeyValuePair<string, object> KVP in AdditionalFields)
            {
                X.AdditionalFields.Add(KVP.Key, KVP.Value);
            }
            X.eAgenturObject = eAgenturObject;
            return X;
        }
        /// <summary>
        /// Backing store for the typed properties below; each getter indexes it directly, so its
        /// key must already exist or the getter throws KeyNotFoundException, while each setter adds
        /// or replaces the entry.
        /// </summary>
        public Dictionary<string, object> AdditionalFields = new Dictionary<string, object>();

        /// <summary>
        /// Values pass through MakeText both when read and when stored, so the dictionary holds the
        /// converted text, not the caller's original object.
        /// </summary>
        public string AddAttributes { get { return mdCommonTypes.MakeText(AdditionalFields["A2807"]); } set { this.AdditionalFields["A2807"] = mdCommonTypes.MakeText(value); } }
        public string DeleteAttributes { get { return mdCommonTypes.MakeText(AdditionalFields["A2808"]); } set { this.AdditionalFields["A2808"] = mdCommonTypes.MakeText(value); } }

        public string StartProcessID { get { return mdCommonTypes.MakeText(AdditionalFields["A2809"]); } set { this.AdditionalFields["A2809"] = mdCommonTypes.MakeText(value); } }
        public string StartProcessAttributes { get { return mdCommonTypes.MakeText(AdditionalFields["A2810"]); } set { this.AdditionalFields["A2810"] = mdCommonTypes.MakeText(value); } }
        public string EventType { get { return mdCommonTypes.MakeText(AdditionalFields["A2811"]); } set { this.AdditionalFields["A2811"] = mdCommonTypes.MakeText(value); } }
        public string EventSubject { get { return mdCommonTypes.MakeText(AdditionalFields["A2812"]); } set { this.AdditionalFields["A2812"] = mdCommonTypes.MakeText(value); } }
        public string Condition { get { return mdCommonTypes.MakeText(AdditionalFields["A2813"]); } set { this.AdditionalFields["A2813"] = mdCommonTypes.MakeText(value); } }

        public string XFormParameter { get { return mdCommonTypes.MakeText(AdditionalFields["A2815"]); } set { this.AdditionalFields["A2815"] = mdCommonTypes.MakeText(value); } }

        /// <summary>
        /// The setter stores the number through MakeText, and the getter converts it back with
        /// MakeIntNullable, so the entry is kept in text form like the others.
        /// </summary>
        public int? Sort { get { return mdCommonTypes.MakeIntNullable(AdditionalFields["A2816"]); } set { this.AdditionalFields["A2816"] = mdCommonTypes.MakeText(value); } }

    }
}
