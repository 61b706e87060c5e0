/*
 * Bundles one search's matching indexes into Ix with its timing and note.
 */
using System;

namespace FastFind {
    sealed class SearchResult { public Index Ix; public int[] Items = new int[0]; public double Ms; public bool LinkMode; public string Note = ""; }
}
