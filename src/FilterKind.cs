/*
 * Names nine filter categories, with All first and Video last.
 */
namespace FastFind;

public enum FilterKind { All, Folder, File, Audio, Compressed, Document, Executable, Picture, Video }
