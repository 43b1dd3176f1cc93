/* Stand-in for VoluMillEngines.dll and VoluMillResources.dll, the Windows DLLs of the native
 * toolpath engine, which can't be had here. It computes no real toolpath: a job's toolpath is
 * the DXF's vertices in order, and a pre-drill job's holes and helixes are the holes that the
 * pre-drill XML names. Only the five functions that src/Program.vb calls are here. Built as one
 * shared library named .\VoluMillEngines.dll, with .\VoluMillResources.dll a symlink to it, so
 * that both share one job table (see build.sh). */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define NO_PART -1023
#define JOB_NOT_FOUND -1004
#define INTERNAL_ERROR -1007
#define BAD_PRE_DRILL -1025

typedef struct { double x, y; } Point;
typedef struct { Point *points; int count; } Points;
typedef struct { Points vertices, holes; } Job;

static Job *jobs;
static int jobCount;

static void add(Points *list, double x, double y) {
  list->points = realloc(list->points, (list->count + 1) * sizeof(Point));
  list->points[list->count].x = x;
  list->points[list->count].y = y;
  list->count++;
}

/* The program hands Windows paths; a '\' becomes '/'. The caller frees the copy. */
static char *unixPath(const char *path) {
  char *copy = strdup(path), *c;
  for (c = copy; *c; c++)
    if (*c == '\\') *c = '/';
  return copy;
}

static FILE *openPath(const char *path, const char *mode) {
  char *slashed = unixPath(path);
  FILE *file = fopen(slashed, mode);
  free(slashed);
  return file;
}

/* A DXF is group-code/value line pairs: code 10 gives a vertex's X, the code 20 after it its Y. */
static int readVertices(const char *dxfPath, Points *vertices) {
  char code[256], value[256];
  double x = 0;
  int haveX = 0;
  FILE *file = openPath(dxfPath, "r");
  if (!file) return 0;
  while (fgets(code, sizeof code, file) && fgets(value, sizeof value, file)) {
    int group = atoi(code);
    if (group == 10) {
      x = atof(value);
      haveX = 1;
    } else if (group == 20 && haveX) {
      add(vertices, x, atof(value));
      haveX = 0;
    }
  }
  fclose(file);
  return vertices->count;
}

/* The value of attribute name="…" inside one tag, or NULL. */
static const char *attribute(const char *tag, const char *end, const char *name) {
  char key[8];
  const char *at;
  snprintf(key, sizeof key, " %s=\"", name);
  at = strstr(tag, key);
  return at && at < end ? at + strlen(key) : NULL;
}

/* Each element of the pre-drill XML that carries x="…" and y="…" is a hole. */
static int readHoles(const char *xmlPath, Points *holes) {
  char *text;
  const char *tag, *end, *x, *y;
  long size;
  FILE *file = openPath(xmlPath, "rb");
  if (!file) return 0;
  fseek(file, 0, SEEK_END);
  size = ftell(file);
  rewind(file);
  text = calloc(size + 1, 1);
  size = fread(text, 1, size, file);
  fclose(file);
  for (tag = strchr(text, '<'); tag && (end = strchr(tag, '>')); tag = strchr(end, '<')) {
    x = attribute(tag, end, "x");
    y = attribute(tag, end, "y");
    if (x && y) add(holes, atof(x), atof(y));
  }
  free(text);
  return holes->count;
}

/* The job with this id, or NULL for an unknown id. */
static Job *findJob(int jobId) {
  return jobId >= 0 && jobId < jobCount ? &jobs[jobId] : NULL;
}

static int newJob(const char *dxfPath, const char *preDrillPath) {
  Job job = {0};
  if (!readVertices(dxfPath, &job.vertices)) return NO_PART;
  if (preDrillPath && !readHoles(preDrillPath, &job.holes)) return BAD_PRE_DRILL;
  jobs = realloc(jobs, (jobCount + 1) * sizeof(Job));
  jobs[jobCount] = job;
  return jobCount++;
}

int submitVoluMill2dJobXMLDXF(const char *xmlPath, const char *dxfPath, int dummy) {
  return newJob(dxfPath, NULL);
}

int submitVoluMill2dJobXMLDXFPreDrill(const char *xmlPath, const char *dxfPath,
                                      const char *xmlpreDrillPath, int dummy) {
  return newJob(dxfPath, xmlpreDrillPath);
}

/* The progress dialog's stand-in: one line with the job and its number of toolpath records. */
int displayProgressDialogForJobId(int jobId) {
  Job *job = findJob(jobId);
  if (!job) return JOB_NOT_FOUND;
  printf("Job %d: %d toolpath records\n", jobId, job->vertices.count);
  fflush(stdout);
  return 0;
}

/* One record per vertex: two doubles, x then y, in machine byte order. */
int getToolpathRecordsBinaryFile(int jobId, const char *outputFile) {
  Job *job = findJob(jobId);
  FILE *file;
  if (!job) return JOB_NOT_FOUND;
  file = openPath(outputFile, "wb");
  if (!file) return INTERNAL_ERROR;
  fwrite(job->vertices.points, sizeof(Point), job->vertices.count, file);
  fclose(file);
  return 0;
}

static int writeHoles(const char *path, const char *list, const char *element, const Points *holes) {
  int i;
  FILE *file = openPath(path, "w");
  if (!file) return INTERNAL_ERROR;
  fprintf(file, "<%s>\n", list);
  for (i = 0; i < holes->count; i++)
    fprintf(file, "  <%s x=\"%g\" y=\"%g\"/>\n", element, holes->points[i].x, holes->points[i].y);
  fprintf(file, "</%s>\n", list);
  fclose(file);
  return 0;
}

int getPreDrilledHolesFiles(int jobId, const char *holesPath, const char *helixesPath) {
  Job *job = findJob(jobId);
  if (!job) return JOB_NOT_FOUND;
  if (writeHoles(holesPath, "Holes", "Hole", &job->holes) < 0) return INTERNAL_ERROR;
  return writeHoles(helixesPath, "Helixes", "Helix", &job->holes);
}
