// Placeholder for 2019ParameterXfmr.dll, the library of Parameter Transformer and QuickClash,
// which is not part of this code base. It holds no tools: only its name and its file version
// 2.0.0.12, so that the install manager has the library to install and to compare.
