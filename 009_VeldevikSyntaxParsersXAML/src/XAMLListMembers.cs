using System;
using Veldevik.Syntax.CodeCompletion;

namespace Veldevik.Syntax.Parsers.XAML
{
    /// <summary>
    /// Represents XAML string <see cref="IListMember"/> item.
    /// </summary>
    public class XAMLListMember : ListMember
    {
        /// <summary>
        /// Gets the full description of the <see cref="IListMember"/> item.
        /// The parameters is true when you need to get a full description.
        /// </summary>
        protected readonly bool FullDescription = true;

        /// <summary>
        /// Initializes a new instance of the <see cref="XAMLListMember"/> class.
        /// </summary>
        public XAMLListMember()
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="XAMLListMember"/> class.
        /// </summary>
        /// <param name="owner">The owner of a list of members.</param>
        /// <param name="fullDescription"></param>
        public XAMLListMember(IListMembers owner, bool fullDescription)
            : base(owner)
        {
            // The field is readonly, so the mode is fixed per instance; the parameterless
            // constructor keeps the default of true.
            FullDescription = fullDescription;
        }

        /// <inheritdoc/>
        public override string Description
        {
            get
            {
                // Members flagged DiscardDescription skip the composed header and show only the
                // base description.
                if (!Attributes.HasFlag(ListMemberAttributes.DiscardDescription))
                {
                    var tip = Desc;
                    if (FullDescription)
                    {
                        // The base description is appended on a new line only when it is
                        // non-empty, so a missing documentation text leaves no trailing break.
                        // With HTML formatting, every CRLF inside it also becomes a break tag.
                        return base.Description != string.Empty ? tip + (Owner != null && Owner.UseHtmlFormatting ?
                            SyntaxConsts.DefaultBrTag +
                            base.Description.Replace("\r\n", SyntaxConsts.DefaultBrTag) :
                            "\r\n" + base.Description) : tip;
                    }
                    else
                    {
                        // The base Desc yields an empty string here, so the base description is
                        // used unless a derived Desc supplies its own text.
                        return tip != string.Empty ? tip :
                            base.Description;
                    }
                }

                return base.Description;
            }
        }

        /// <summary>
        /// Gets full description of <see cref="ListMember"/>.
        /// </summary>
        protected virtual string Desc => !FullDescription ? string.Empty :
                JoinWithSpace(Qualifier, DataType, DisplayText);
    }

    /// <summary>
    /// A list of members shown during editing of XAML source code.
    /// </summary>
    public class XAMLListMembers : ListMembers
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="XAMLListMembers"/> class.
        /// </summary>
        public XAMLListMembers()
        {
        }
    }
}
