/*
 * Turns a DataContainer tree into nodes. Each node's Data maps column names to values, and its
 * SubTrees holds, for each detail name, the child nodes linked to that row. FromDataContainer
 * first runs BuildLookupCache, which, for each detail with a ParentColumnIdMapping, groups the
 * child rows by a string key built from their linked columns and prebuilds the nodes of each
 * group. BuildDataTree then builds each parent row's key from its own linked columns and fetches
 * the matching group with one dictionary lookup. Cache entries are keyed by dotted path, so
 * details with the same name at different depths stay apart.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace OutputPro.Core.Data
{
    /// <summary>
    /// Represents a data record with nested relations.
    /// </summary>
    public class DataTreeNode
    {
        public Dictionary<string, object> Data { get; set; }
        public Dictionary<string, List<DataTreeNode>> SubTrees { get; set; }

        /// <summary>
        /// Converts a DataContainer into a list of nested DataTreeNodes, where SubTrees represent one to many relations.
        /// This allows LINQ based analysis of the Data tree which speeds up the execution tremendously (i.e. filters)
        /// in contrary to using the indexes of DataContainer.Rows.
        /// </summary>
        public static List<DataTreeNode> FromDataContainer(DataContainer container)
        {
            // cache to now always iterate over all levels
            var cache = new Dictionary<string, SubTreeLookup>();
            BuildLookupCache(container, cache);

            return BuildDataTree(container, cache);
        }

        private static void BuildLookupCache(DataContainer container, Dictionary<string, SubTreeLookup> cache,
            string path = "")
        {
            if (container.DetailContainers == null)
            {
                return;
            }

            foreach (var (name, childContainer) in container.DetailContainers)
            {
                if (childContainer.ParentColumnIdMapping == null)
                {
                    continue;
                }

                var currentPath = path + name;
                // Values and Keys of the same unchanged dictionary enumerate in matching order, so
                // parentIndices[i] and childIndices[i] form one mapping pair.
                var parentIndices = childContainer.ParentColumnIdMapping.Values.ToArray();
                var childIndices = childContainer.ParentColumnIdMapping.Keys.ToArray();

                var rawGroupedSubTree = new Dictionary<string, List<object[]>>(StringComparer.Ordinal);
                foreach (var childContainerRow in childContainer.Rows)
                {
                    var key = BuildKey(childContainerRow, childIndices);
                    if (!rawGroupedSubTree.TryGetValue(key, out var group))
                        rawGroupedSubTree[key] = group = new List<object[]>();
                    group.Add(childContainerRow);
                }

                // Deeper levels are cached first, because building this child's nodes below looks
                // up the grandchild groups by path.
                BuildLookupCache(childContainer, cache, currentPath + ".");

                var groupedSubTree =
                    new Dictionary<string, List<DataTreeNode>>(StringComparer.Ordinal);

                foreach (var (key, rows) in rawGroupedSubTree)
                {
                    groupedSubTree[key] =
                        BuildDataTree(childContainer, cache, currentPath + ".", rows);
                }

                // Store the parent indices that map to the child indices in the corresponding child container
                cache[currentPath] = new SubTreeLookup(parentIndices, groupedSubTree);
            }
        }

        /// <summary>
        /// rowsOverride limits the nodes to one group of rows. path must be the same prefix that
        /// was used when this container's details were cached.
        /// </summary>
        private static List<DataTreeNode> BuildDataTree(DataContainer container,
            Dictionary<string, SubTreeLookup> cache, string path = "",
            List<object[]> rowsOverride = null)
        {
            var rows = rowsOverride ?? container.Rows;

            var dataTree = new List<DataTreeNode>(rows.Count);
            foreach (var row in rows)
            {
                var node = new Dictionary<string, object>();
                for (int c = 0; c < container.Columns.Count; c++)
                {
                    node[container.Columns[c].Name] = row[c];
                }

                Dictionary<string, List<DataTreeNode>> subTrees = null;

                if (container.DetailContainers != null)
                {
                    foreach (var childContainerName in container.DetailContainers.Keys)
                    {
                        var currentPath = path + childContainerName;
                        // Details without a mapping have no cache entry and are left out of
                        // SubTrees, which stays null if no detail was cached. A parent row with no
                        // matching children gets an empty list.
                        if (cache.TryGetValue(currentPath, out var lookup))
                        {
                            var key = BuildKey(row, lookup.ParentIndices);

                            subTrees ??= new Dictionary<string, List<DataTreeNode>>();
                            subTrees[childContainerName] = lookup.GroupedSubTrees.GetValueOrDefault(key) ??
                                                           new List<DataTreeNode>();
                        }
                    }
                }

                dataTree.Add(new DataTreeNode
                {
                    Data = node,
                    SubTrees = subTrees
                });
            }

            return dataTree;
        }

        /// <summary>
        /// Example: row [7, null, "A"] with indices [0, 2] gives "7|A". Values are compared through
        /// ToString, so a boxed int 5 and a long 5 give the same key, and so do null and "".
        /// </summary>
        private static string BuildKey(object[] row, int[] indices)
        {
            var values = new string[indices.Length];
            for (int i = 0; i < indices.Length; i++)
            {
                values[i] = row[indices[i]]?.ToString() ?? "";
            }

            return string.Join("|", values);
        }

        private record SubTreeLookup(int[] ParentIndices,
            Dictionary<string, List<DataTreeNode>> GroupedSubTrees);
    }
}
