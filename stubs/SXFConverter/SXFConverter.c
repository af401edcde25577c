/*
 * ネイティブ SXF 変換ライブラリ OBVOZO.ArcGIS.SXFConverter の代用 (stand-in)。
 * 本物の SXF 変換器はそれを呼ぶツール全部より大きくなるため、ここでは変換を行わない:
 * ImportSXF / ExportSXF は受け取った呼び出し (ファイル名・名前・数値・範囲) を標準出力に書き、
 * 0 を返すだけである。
 * 呼び出し側 (004 の SXFImporterFunction.cs / SXFExporterFunction.cs) の DllImport に合わせる:
 * 文字列は [MarshalAs(UnmanagedType.LPStr)] (Mono on Linux では UTF-8 の char*)、
 * インターフェイス引数 (IWorkspaceName, ITrackCancel, IGPMessages) はポインタで届くが使わない。
 * ビルド: gcc -shared -fPIC -o libOBVOZO.ArcGIS.SXFConverter.so SXFConverter.c
 */
#include <stdio.h>

static const char *str(const char *s)
{
	return s ? s : "(null)";
}

int ImportSXF(const char *in_file, void *out_workspace, const char *feature_dataset_name,
	int option, void *track_cancel, void *messages)
{
	(void)out_workspace;
	(void)track_cancel;
	(void)messages;
	printf("SXFConverter ImportSXF\n");
	printf("  in_file: %s\n", str(in_file));
	printf("  feature_dataset_name: %s\n", str(feature_dataset_name));
	printf("  option: %d\n", option);
	fflush(stdout);
	return 0;
}

int ExportSXF(const char *in_layer, double xmin, double xmax, double ymin, double ymax,
	const char *out_file, int out_type, int paper_type, int paper_dir,
	void *track_cancel, void *messages)
{
	(void)track_cancel;
	(void)messages;
	printf("SXFConverter ExportSXF\n");
	printf("  in_layer: %s\n", str(in_layer));
	printf("  extent: xmin=%.6f xmax=%.6f ymin=%.6f ymax=%.6f\n", xmin, xmax, ymin, ymax);
	printf("  out_file: %s\n", str(out_file));
	printf("  out_type: %d\n", out_type);
	printf("  paper_type: %d\n", paper_type);
	printf("  paper_dir: %d\n", paper_dir);
	fflush(stdout);
	return 0;
}
