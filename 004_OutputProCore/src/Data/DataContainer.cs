/*
 * Holds a table of named, typed columns and positional object[] rows, plus optional named detail
 * tables linked to their parent by pairs of column indexes. Filter and GetChildRows follow that
 * link downward: a set of parent rows selects the detail rows whose linked columns hold one of
 * those parents' values, and Filter repeats this at every level. FixTypes converts boxed numbers
 * to each column's declared type across the whole tree. ToDataTree hands the container to
 * DataTreeNode for a nested, dictionary-based view of the same data.
 */
using OutputPro.Core.Serialization;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.Json.Serialization;

namespace OutputPro.Core.Data
{
    [Serializable]
    public class DataContainer
    {
        public string Name { get; set; }
        public List<DataContainerColumn> Columns { get; set; }
        /// <summary>
        /// Rows are positional, so row[i] belongs to Columns[i]. FixTypes skips rows shorter than
        /// Columns, but ToDictionary and DataTreeNode read every column index.
        /// </summary>
        public List<object[]> Rows { get; set; }

        // DetailDataContainers (may be null)
        public Dictionary<string, DataContainer> DetailContainers { get; set; }

        // ParentId to Column mapping (may be null)
        // This mapping maps the field ids from the parent to the column ids of the decendant container
        // It is necessary when filtering a detail records because the filter values come from the parent and refer to the parent structure
        public Dictionary<int, int> ParentColumnIdMapping { get; set; }

        // Settings
        private SnapshotSettings _settings = new SnapshotSettings();

        /// <summary>
        /// The lists are stored as given, so the caller and this container share them.
        /// </summary>
        public DataContainer(string name, List<DataContainerColumn> columns, List<object[]> rows)
        {
            Name = name;
            Columns = columns;
            Rows = rows;
        }

        public DataContainer()
        {
        }

        /// <summary>
        /// Returns a new container over selectedRows that reuses this container's Columns. Each
        /// detail is narrowed to the rows linked to selectedRows and then filtered recursively, so
        /// the whole tree below shows only data reachable from the chosen rows.
        /// </summary>
        public DataContainer Filter(List<object[]> selectedRows)
        {
            var filteredDataContainer = new DataContainer(Name, Columns, selectedRows);
            // The mapping is shared rather than copied, so the copy can be filtered again in the
            // same way.
            filteredDataContainer.ParentColumnIdMapping = ParentColumnIdMapping;

            if (DetailContainers?.Count > 0)
            {
                // The copy's detail dictionary ignores case, whatever comparer the source
                // dictionary used.
                filteredDataContainer.DetailContainers ??= new Dictionary<string, DataContainer>(StringComparer.InvariantCultureIgnoreCase);

                foreach (var (detailName, detailDataContainer) in DetailContainers)
                {
                    var filteredRows = GetChildRows(detailName, selectedRows);
                    // Such a detail is left out of the copy entirely, not copied unfiltered.
                    if (filteredRows == null) // no mapping available
                    {
                        continue;
                    }

                    filteredDataContainer.DetailContainers[detailName] = detailDataContainer.Filter(filteredRows);
                }
            }

            return filteredDataContainer;
        }

        public List<DataTreeNode> ToDataTree()
        {
            return DataTreeNode.FromDataContainer(this);
        }

        /// <summary>
        /// The ids are indexes into Rows. They are turned into row arrays and passed to the
        /// overload below.
        /// </summary>
        public List<object[]> GetChildRows(string childContainerName, List<int> selectedRowIds)
        {
            var selectedRows = selectedRowIds.ConvertAll(id => Rows[id]);
            return GetChildRows(childContainerName, selectedRows);
        }

        /// <summary>
        /// In ParentColumnIdMapping, the key is a child column index and the value is a parent
        /// column index. Example: with mapping {0: 2} and parent rows whose column 2 holds 5 and 8,
        /// the result is every child row whose column 0 is 5 or 8. Returns null when the child has
        /// no mapping.
        /// </summary>
        public List<object[]> GetChildRows(string childContainerName, List<object[]> selectedRows)
        {
            // childContainerName must be a key of DetailContainers, because the dictionary indexer
            // does not return null for a missing name.
            var childContainer = DetailContainers?[childContainerName];
            if (childContainer?.ParentColumnIdMapping == null)
            {
                return null;
            }

            var filterValues = childContainer.ParentColumnIdMapping.ToDictionary(mapping => mapping.Key,
                mapping => selectedRows.ConvertAll(selectedRow => selectedRow[mapping.Value]));

            // Each mapping pair is checked on its own, so a child row passes when every linked
            // column matches some selected parent. The match need not come from the same parent
            // row. Values are compared with Equals, so a boxed int 5 does not match a boxed long
            // 5.
            var filteredRows = childContainer.Rows.Where(childRow =>
                    filterValues.All(filter => filter.Value.Contains(childRow[filter.Key])))
                .ToList();

            return filteredRows;
        }

        /// <summary>
        /// Maps each column name to the value at rowIndex. If two columns share a name, the later
        /// column wins.
        /// </summary>
        public Dictionary<string, object> ToDictionary(int rowIndex)
        {
            var dictionary = new Dictionary<string, object>();

            for (int i = 0; i < Columns.Count; i++)
            {
                dictionary[Columns[i].Name] = Rows[rowIndex][i];
            }

            return dictionary;
        }

        /// <summary>
        /// Takes the first column whose name matches exactly, case-sensitive. A null result can
        /// mean either an unknown key or a stored null.
        /// </summary>
        public object Get(int rowIndex, string key)
        {
            int column =
                Columns.FindIndex(column2 => column2.Name == key);
            if (column == -1)
            {
                return null;
            }

            return Rows[rowIndex][column];
        }

        /// <summary>
        /// Searches in this order: this container's own name, then a direct key among its details
        /// (using that dictionary's comparer), then each detail depth-first. The first hit is
        /// returned, or null if nothing matches.
        /// </summary>
        public DataContainer FindSubDataContainerRecursive(string name)
        {
            if (Name == name)
            {
                return this;
            }

            if (DetailContainers != null)
            {
                if (DetailContainers.TryGetValue(name, out var data))
                {
                    return data;
                }

                foreach (var dataContainer in DetailContainers.Values)
                {
                    var result = dataContainer.FindSubDataContainerRecursive(name);
                    if (result != null)
                    {
                        return result;
                    }
                }
            }

            return null;
        }

        /// <summary>
        /// For each column, values whose runtime type differs from the declared type and cannot be
        /// assigned to it are converted between int, long, double and decimal. Nulls, missing cells
        /// and any other type pairs are left as they are.
        /// </summary>
        public void FixTypes()
        {
            for (int c = 0; c < Columns.Count; c++)
            {
                var type = Columns[c].Type;

                for (var r = 0; r < Rows.Count; r++)
                {
                    var row = Rows[r];
                    if (row.Length <= c || row[c] == null) continue;

                    var value = row[c];
                    var valueType = value.GetType();

                    // Values already of the column type, or of a type assignable to it, are not
                    // touched.
                    if (valueType != type && !type.IsAssignableFrom(valueType))
                    {
                        // Transform numeric types to the one expected by the column, e.g. convert int to long since that is what JsonSerializer.Deserialize() deserializes whereas GetTable() returns all numbers as int
                        if (type == typeof(int))
                        {
                            if (valueType == typeof(long))
                            {
                                row[c] = Convert.ToInt32(value);
                            }
                            else if (valueType == typeof(double))
                            {
                                // Convert.ToInt32 rounds to the nearest integer, with halves going
                                // to the even number, so 2.5 becomes 2 and 3.5 becomes 4. Values
                                // outside the int range throw OverflowException.
                                row[c] = Convert.ToInt32((double)value);
                            }
                        }
                        else if (type == typeof(long))
                        {
                            if (valueType == typeof(int))
                            {
                                row[c] = Convert.ToInt64(value);
                            }
                            else if (valueType == typeof(double))
                            {
                                row[c] = Convert.ToInt64((double)value);
                            }
                        }
                        else if (type == typeof(double))
                        {
                            if (valueType == typeof(int))
                            {
                                row[c] = Convert.ToDouble(value);
                            }
                            else if (valueType == typeof(long))
                            {
                                row[c] = Convert.ToDouble(value);
                            }
                        }
                        else if (type == typeof(decimal))
                        {
                            if (valueType == typeof(int))
                            {
                                row[c] = Convert.ToDecimal(value);
                            }
                            else if (valueType == typeof(long))
                            {
                                row[c] = Convert.ToDecimal(value);
                            }
                            else if (valueType == typeof(double))
                            {
                                row[c] = Convert.ToDecimal(value);
                            }
                        }
                    }
                }
            }

            // Recurses so that every detail level gets the same conversion.
            if (DetailContainers?.Count > 0)
            {
                foreach (var detailDataContainer in DetailContainers.Values)
                {
                    detailDataContainer.FixTypes();
                }
            }
        }
    }

    public class DataContainerColumn
    {
        public string Name { get; set; }

        /// <summary>
        /// Written to JSON as the short type name, for example Int32, by TypeNameConverter.
        /// </summary>
        [JsonConverter(typeof(TypeNameConverter))]
        public Type Type { get; set; }

        public DataContainerColumn(string name, Type type)
        {
            Name = name;
            Type = type;
        }
    }
}
