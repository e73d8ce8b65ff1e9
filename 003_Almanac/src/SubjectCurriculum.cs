/*
 * Record types holding a versioned subject curriculum and the lessons it lists.
 */
namespace Almanac;
internal sealed record CurriculumLesson(long Id,string Title);
internal sealed record SubjectCurriculum(Guid Id,Guid Series,int Version,string Title,
    long SubjectId,string Subject,CurriculumLesson[] Lessons,string? Description=null);
