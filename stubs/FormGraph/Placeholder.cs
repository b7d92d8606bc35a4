// Placeholder for 2019FormGraph.dll, a library of the Parameter Transformer, which is not part of
// this code base. It holds no code: only its name and its file version 1.0.0.01, so that the
// install manager has the library to install and to compare.
